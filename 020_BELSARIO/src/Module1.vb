Imports System.Data.OleDb

''' <summary>
''' Grades one student's Office exam answer from a pipe-separated command line. The arguments are
''' parsed into an ExamLibINFO, running copies of the subject's Office application are killed, and
''' the scoring file and encoded standard answer files are checked. A VelteFen scorer for Excel,
''' Word, PowerPoint or Access then compares the student's files with the answers, and the result
''' goes to a log and an Access database. Main fixes this order, and the module-level
''' stcExamLibScore is passed ByRef to each step, so every step fills or reads the same record. The
''' shared progress form pg is created in DeCodeANSFile and supplies the message table and progress
''' bar handed to the scorer. EnCoderFiles and DeCoderFiles convert files to and from the
''' underscore-extension form, using a one-byte XOR key stored as the second byte of each encoded
''' file.
''' </summary>
Module Module1
    ''' <summary>
    ''' Holds the arguments after the program name; GetExamLibINFO splits them on | and reads
    ''' indexes 0 to 9, plus index 10 for type Y, so type N needs at least ten fields and type Y
    ''' eleven.
    ''' </summary>
    Dim strCommand As String = Command()
    ''' <summary>
    ''' Created in DeCodeANSFile; GetScore reads its dt, pg and root, so DeCodeANSFile must run
    ''' first.
    ''' </summary>
    Dim pg As progress
    Dim strNum As String
    Dim strScoreFile As String
    Dim strAnsFile As String
    Dim strAnsFile1 As String
    Dim bolEX2013 As Boolean
    Dim bolWD2013 As Boolean
    Dim bolPPT2013 As Boolean
    Dim bolACCESS2013 As Boolean
    ''' <summary>
    ''' Passed ByRef to GetExamLibINFO and DeCodeANSFile, which also read it by this name; both
    ''' names refer to the same storage, so values set through the parameter are visible through the
    ''' field at once.
    ''' </summary>
    Dim stcExamLibScore As ExamLibINFO
    ''' <summary>
    ''' Standard answer file names with underscore extensions, built by DeCodeANSFile; each must
    ''' exist beside Std_ANSFile1.
    ''' </summary>
    Dim files() As String = Nothing
    ''' <summary>
    ''' Row id returned by pg.set_data and passed back in the following calls for the same check.
    ''' </summary>
    Dim id As Integer = -1
    Dim stuans As String = ""
    ''' <summary>
    ''' Set by DeCodeANSFile when the scoring file or any standard answer file is absent.
    ''' </summary>
    Dim bolANSFileMissing As Boolean = False
    Sub Main()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' The raw command line is logged before parsing, so it is on disk even if a missing field
        ' makes GetExamLibINFO throw.
        Call WriteDebugLog(strCommand)
        Call GetExamLibINFO(strCommand, stcExamLibScore)
        ' Office processes for the subject are ended before DeCodeANSFile and GetScore open any
        ' answer file.
        Call KillOfficeProcess(stcExamLibScore)
        Call DeCodeANSFile(stcExamLibScore)
        ' When a file is missing, nothing is scored, logged or stored, and the progress form stays
        ' as last updated.
        If bolANSFileMissing Then Exit Sub
        Call GetScore(stcExamLibScore)
        ' WriteScoreLog and SaveScore read outputStr, the score fields and ExamScore that GetScore
        ' fills, so both must follow it.
        Call WriteScoreLog(stcExamLibScore)
        Call SaveScore(stcExamLibScore)
    End Sub

    ''' <summary>
    ''' Writes an encoded copy of each selected file into TargetFolder, with the last character of
    ''' the extension changed to an underscore. Output byte 0 is input byte 0 XOR a key, byte 1 is
    ''' the key itself, and each later byte is the next input byte XOR the same key. A nonempty
    ''' input therefore grows by one byte; e.g. input 41 42 with key 05 gives 44 05 47. DeCoderFiles
    ''' reverses this.
    ''' </summary>
    Public Sub EnCoderFiles(ByVal FilnamePrefix As String, ByVal Extension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim arrFiles() As String = Nothing
        '檔案採加密模式如下:
        '1.檔案的位置0與1的字母會被交錯進行Xor比對

        '測試用
        If Not allFile Then
            ' Two slots are allocated but only slot 0 is filled; the Nothing left in slot 1 ends
            ' the loop after one file.
            ReDim arrFiles(1)
            arrFiles(0) = SrcFolder & Sourcefile
        Else
            ' SrcFolder must end with a separator, because single-file mode joins it directly to
            ' Sourcefile and the bare name below is found by removing it from the full path.
            arrFiles = IO.Directory.GetFiles(SrcFolder, FilnamePrefix & "*." & Extension)
        End If

        For i As Integer = 0 To arrFiles.Length - 1
            If arrFiles(i) Is Nothing Then Exit For
            Dim encodeByte, randomValue As Byte
            Dim tempFileName As String
            Dim tempExtension As String
            Dim tempTarget As String
            Dim FS_Source As IO.FileStream
            Dim FS_Target As IO.FileStream
            Dim BR As IO.BinaryReader
            Dim bw As IO.BinaryWriter
            Dim i2 As Integer = 0

            ' The seed is the current second, 0 to 59.
            Randomize(DateAndTime.Second(Now))
            ' Rnd returns at least 0 and below 1, so after rounding to a Byte the key lies between
            ' 3 and 253 and is never 0.
            randomValue = Rnd() * 250 + 3

            ' Removing SrcFolder from the full path leaves the bare name, e.g. "XLA03.xlsx".
            tempFileName = arrFiles(i).Replace(SrcFolder, "")
            ' For Extension "xlsx" this gives "xls_".
            tempExtension = Extension.Substring(0, Extension.Length - 1) & "_"
            ' E.g. TargetFolder "D:\Out\" and "XLA03.xlsx" give "D:\Out\XLA03.xls_".
            tempTarget = TargetFolder & tempFileName.Replace("." & Extension, "." & tempExtension)

            ' Removed first because the target is opened with CreateNew, which fails when the file
            ' exists.
            If IO.File.Exists(tempTarget) Then
                IO.File.Delete(tempTarget)
            End If

            FS_Source = New IO.FileStream(arrFiles(i), IO.FileMode.Open, IO.FileAccess.Read)
            BR = New IO.BinaryReader(FS_Source)
            FS_Target = New IO.FileStream(tempTarget, IO.FileMode.CreateNew)
            bw = New IO.BinaryWriter(FS_Target)

            BR.BaseStream.Position = 0

            Try
                ' The loop only ends when ReadByte throws EndOfStreamException at end of input;
                ' the Catch below turns that into a normal finish. An empty input ends on the
                ' first read and yields an empty target with no key.
                Do While 1
                    ' At output position 1 the key is written without consuming input, so input
                    ' byte 1 lands at position 2.
                    If i2 = 1 Then
                        bw.Write(randomValue)
                    Else
                        '1.檔案的第一個字 陣亂數加密值之 一對一做XOR
                        encodeByte = BR.ReadByte Xor randomValue
                        bw.Write(encodeByte)
                    End If
                    i2 += 1
                Loop
            Catch endOf As IO.EndOfStreamException
            Finally
                ' Closing the reader and writer also closes their streams and flushes the encoded
                ' file.
                BR.Close()
                bw.Close()
            End Try
        Next
        ' One message box is shown after all files, however many were processed.
        MessageBox.Show("OK")
    End Sub

    ''' <summary>
    ''' Restores files written by EnCoderFiles: byte 0 and the key at byte 1 are read, byte 0 XOR
    ''' key is written, then each later byte is XORed with the key; e.g. encoded 44 05 47 gives 41
    ''' 42. Files are chosen by eExtension, and in each target name eExtension is replaced by
    ''' dExtension.
    ''' </summary>
    Public Sub DeCoderFiles(ByVal FilnamePrefix As String, ByVal eExtension As String, ByVal dExtension As String, ByVal SrcFolder As String, ByVal Sourcefile As String, ByVal TargetFolder As String, ByVal allFile As Boolean)
        Dim arrFiles() As String = Nothing

        '檔案採解密模式如下:
        '1.檔案的內容第一個字 取得亂數之加密值解密
        '2.檔案的內容第二個字 取得亂數之加密值解密
        '3.檔案的內容第三個字 取得亂數之加密值解密
        '...循序解密
        '完成解密

        '測試用
        If Not allFile Then
            ' Only slot 0 is filled; the Nothing in slot 1 ends the loop after one file.
            ReDim arrFiles(1)
            arrFiles(0) = SrcFolder & Sourcefile
        Else
            arrFiles = IO.Directory.GetFiles(SrcFolder, FilnamePrefix & "*." & eExtension)
        End If

        For i As Integer = 0 To arrFiles.Length - 1
            If arrFiles(i) Is Nothing Then Exit For
            Dim decodeByte, randomValue As Byte
            Dim tempFileName As String
            Dim tempTarget As String
            Dim FS_Source As IO.FileStream
            Dim FS_Target As IO.FileStream
            Dim BR As IO.BinaryReader = Nothing
            Dim bw As IO.BinaryWriter = Nothing

            tempFileName = arrFiles(i).Replace(SrcFolder, "")
            ' E.g. "XLA03.xls_" with dExtension "xlsx" becomes TargetFolder & "XLA03.xlsx".
            tempTarget = TargetFolder & tempFileName.Replace("." & eExtension, "." & dExtension)

            Try
                FS_Source = New IO.FileStream(arrFiles(i), IO.FileMode.Open, IO.FileAccess.Read)
                BR = New IO.BinaryReader(FS_Source)
                ' CreateNew needs the decoded file not to exist yet; nothing here deletes it
                ' beforehand.
                FS_Target = New IO.FileStream(tempTarget, IO.FileMode.CreateNew)
                bw = New IO.BinaryWriter(FS_Target)

                BR.BaseStream.Position = 0

                ' A file shorter than two bytes throws EndOfStreamException here and leaves an
                ' empty target.
                Dim r0 As Byte = BR.ReadByte
                Dim r1 As Byte = BR.ReadByte
                ' Byte 0 was encoded with the same key, so XOR with r1 restores it.
                bw.Write(r0 Xor r1)
                ' Ends only when ReadByte reaches the end of input and throws.
                Do While True
                    decodeByte = BR.ReadByte Xor r1
                    bw.Write(decodeByte)
                Loop
            Catch endOf As IO.EndOfStreamException
            Finally
                ' The Nothing checks matter because a failure while opening can leave the reader
                ' or writer unassigned.
                If BR IsNot Nothing Then BR.Close()
                If bw IsNot Nothing Then bw.Close()
            End Try
        Next
        MessageBox.Show("OK")
    End Sub

    ''' <summary>
    ''' Checks that the scoring (.ans) file exists and reads from it the list of answer names.
    ''' strFile gets the names with normal Office extensions, the student's files. _strFile and the
    ''' field files get the same names with underscore extensions, the encoded standard answers.
    ''' Each encoded name must then exist in the folder of Std_ANSFile1. Any missing file sets
    ''' bolANSFileMissing and returns early.
    ''' </summary>
    Private Sub DeCodeANSFile(ByRef tmpARGs As ExamLibINFO)
        Dim tmparr() As String
        Dim i As Integer
        Dim objanw As BELVIFEN_rsa.anw

        ' GetScore reuses this form for its message table and progress bar.
        pg = New progress

        ' Type N shows the question number; type Y shows only the subject.
        Select Case tmpARGs.ExamType
            Case "N"
                pg.lab.Text = "目前正在評 " + tmpARGs.SubjectName + " 第 " + tmpARGs.ExamLibNo + "  題"
            Case "Y"
                pg.lab.Text = "目前正在評 " + tmpARGs.SubjectName
        End Select
        Try
            ' Any error from clearing the table is ignored.
            pg.dt.Clear()
        Catch ex As Exception
        End Try
        pg.Show()
        id = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
        ' Std_ANSFile2 is the answer folder plus a name such as XLA03.ans, built by
        ' GetSTDAnsFileName.
        If Not IO.File.Exists(tmpARGs.Std_ANSFile2) Then
            pg.set_data("檢查核分檔是否存在", "核分檔不存在", id, False)
            bolANSFileMissing = True
            Exit Sub
        Else
            pg.set_data("檢查核分檔是否存在", "完成", id, False)
        End If

        ' The files property of anw is used as a comma-separated list of answer file names.
        objanw = New BELVIFEN_rsa.anw
        Select Case tmpARGs.SubjectName.ToUpper
            Case "EXCEL 2013", "EXCEL2013"
                objanw.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"
                        objanw.SrcFile = tmpARGs.Std_ANSFile2
                        ' Type N takes the file list stored with the scoring file.
                        tmpARGs.strFile = objanw.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        ' Other types use the name of Std_ANSFile1 with xls_ restored; e.g.
                        ' "D:\Ans\XL03\XLA03.xls_" gives strFile "XLA03.xlsx" and _strFile
                        ' "XLA03.xls_".
                        tmparr = stcExamLibScore.Std_ANSFile1.Replace("xls_", "xlsx").Split("\")
                        tmpARGs.strFile = tmparr(tmparr.Length - 1)
                        tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                        files = tmpARGs._strFile.Split(",")
                End Select
            Case "WORD 2013", "WORD2013"
                objanw.SrcFile = tmpARGs.Std_ANSFile2

                Select Case tmpARGs.ExamType
                    Case "N"
                        objanw.SrcFile = tmpARGs.Std_ANSFile2
                        tmpARGs.strFile = objanw.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        ' With one listed file the name comes from Std_ANSFile1, as for Excel;
                        ' with several, the listed names are kept but renumbered to the current
                        ' question.
                        If objanw.files.Split(",").Length = 1 Then
                            tmparr = stcExamLibScore.Std_ANSFile1.Replace("doc_", "docx").Split("\")
                            tmpARGs.strFile = tmparr(tmparr.Length - 1)
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")
                        Else
                            tmpARGs.strFile = objanw.files
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")
                            tmpARGs.strFile = ""

                            For iAns As Integer = 0 To files.Length - 1
                                ' Entries starting with WP, case-insensitive, with digits in
                                ' characters 3 and 4 get those two characters replaced by
                                ' ExamLibNo padded to two digits; "WPA01.doc_" with ExamLibNo "7"
                                ' becomes "WPA07.doc_". And evaluates both sides, so every entry
                                ' needs at least five characters.
                                If files(iAns).Substring(0, 2).ToUpper = "WP" And IsNumeric(files(iAns).Substring(3, 2)) Then
                                    files(iAns) = files(iAns).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & files(iAns).Substring(5, files(iAns).Length - 5)
                                    tmpARGs.strFile = tmpARGs.strFile & files(iAns) & ","
                                Else
                                    tmpARGs.strFile = tmpARGs.strFile & files(iAns) & ","
                                End If
                            Next
                            ' The trailing comma is dropped and doc_ turned back into docx, so
                            ' strFile names the student's files; _strFile and files are then
                            ' rebuilt from it.
                            tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1).Replace("doc_", "docx")
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")
                        End If
                End Select
            Case "POWERPOINT 2013", "POWERPOINT2013"
                objanw.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"
                        objanw.SrcFile = tmpARGs.Std_ANSFile2
                        tmpARGs.strFile = objanw.files
                        tmpARGs._strFile = tmpARGs.strFile
                        ' IndexOf above 0 is the presence test; each of pptx, potx and thmx found
                        ' is mapped to its underscore form, so one list may mix all three.
                        If tmpARGs.strFile.IndexOf("pptx") > 0 Then
                            tmpARGs._strFile = tmpARGs.strFile.Replace("pptx", "ppt_")
                        End If
                        If tmpARGs.strFile.IndexOf("potx") > 0 Then
                            tmpARGs._strFile = tmpARGs._strFile.Replace("potx", "pot_")
                        End If
                        If tmpARGs.strFile.IndexOf("thmx") > 0 Then
                            tmpARGs._strFile = tmpARGs._strFile.Replace("thmx", "thm_")
                        End If
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        If objanw.files.Split(",").Length = 1 Then
                            ' tmparr gets the last path segment of Std_ANSFile1, with whichever of
                            ' ppt_, pot_ or thm_ it contains restored to the x form.
                            If stcExamLibScore.Std_ANSFile1.IndexOf("ppt_") > 0 Then
                                tmparr = stcExamLibScore.Std_ANSFile1.Replace("ppt_", "pptx").Split("\")
                            End If
                            If stcExamLibScore.Std_ANSFile1.IndexOf("pot_") > 0 Then
                                tmparr = stcExamLibScore.Std_ANSFile1.Replace("pot_", "potx").Split("\")
                            End If
                            If stcExamLibScore.Std_ANSFile1.IndexOf("thm_") > 0 Then
                                tmparr = stcExamLibScore.Std_ANSFile1.Replace("thm_", "thmx").Split("\")
                            End If

                            tmpARGs.strFile = tmparr(tmparr.Length - 1)
                            If tmpARGs.strFile.IndexOf("pptx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("pptx", "ppt_")
                            End If

                            If tmpARGs.strFile.IndexOf("potx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("potx", "pot_")
                            End If
                            If tmpARGs.strFile.IndexOf("thmx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("thmx", "thm_")
                            End If
                            files = tmpARGs._strFile.Split(",")
                        Else
                            ' With several listed files, each entry starting with PP is renumbered
                            ' as in the Word case, e.g. "PPA01.pptx" with ExamLibNo "12" becomes
                            ' "PPA12.pptx". The entry goes into strFile as is and into _strFile
                            ' once for each of pptx, potx or thmx it contains.
                            tmparr = objanw.files.Split(",")
                            tmpARGs.strFile = ""
                            tmpARGs._strFile = ""
                            For iAns As Integer = 0 To tmparr.Length - 1
                                If tmparr(iAns).Substring(0, 2).ToUpper = "PP" And IsNumeric(tmparr(iAns).Substring(3, 2)) Then
                                    tmparr(iAns) = tmparr(iAns).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & tmparr(iAns).Substring(5, tmparr(iAns).Length - 5)
                                    tmpARGs.strFile = tmpARGs.strFile & tmparr(iAns) & ","
                                Else
                                    tmpARGs.strFile = tmpARGs.strFile & tmparr(iAns) & ","
                                End If

                                If tmparr(iAns).IndexOf("pptx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & tmparr(iAns).Replace("pptx", "ppt_") & ","
                                End If
                                If tmparr(iAns).IndexOf("potx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & tmparr(iAns).Replace("potx", "pot_") & ","
                                End If
                                If tmparr(iAns).IndexOf("thmx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & tmparr(iAns).Replace("thmx", "thm_") & ","
                                End If

                            Next
                            ' Both lists lose their trailing comma before files is split from the
                            ' underscore list.
                            tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1)
                            tmpARGs._strFile = tmpARGs._strFile.Substring(0, tmpARGs._strFile.Length - 1)
                            files = tmpARGs._strFile.Split(",")
                        End If
                End Select
            Case "ACCESS 2013", "ACCESS2013"
                objanw.SrcFile = tmpARGs.Std_ANSFile2

                Select Case tmpARGs.ExamType
                    Case "N"
                        objanw.SrcFile = tmpARGs.Std_ANSFile2
                        tmpARGs.strFile = objanw.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("accdb", "accd_")
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        ' Same as the Excel case, with accd_ and accdb.
                        tmparr = stcExamLibScore.Std_ANSFile1.Replace("accd_", "accdb").Split("\")
                        tmpARGs.strFile = tmparr(tmparr.Length - 1)
                        tmpARGs._strFile = tmpARGs.strFile.Replace("accdb", "accd_")
                        files = tmpARGs._strFile.Split(",")
                End Select
        End Select

        Dim objfileinfo As IO.FileInfo
        Dim strfilepath As String

        ' Each underscore-extension name must be in the folder holding Std_ANSFile1; the first
        ' missing one stops the check.
        For i = 0 To files.Length - 1
            ' Every pass builds the same FileInfo; only its directory is used.
            objfileinfo = New IO.FileInfo(tmpARGs.Std_ANSFile1)

            strfilepath = objfileinfo.Directory.FullName
            ' Each file adds a new status row, so the completion update after the loop goes to the
            ' last row's id.
            id = pg.set_data("檢查標準答案檔是否存在", "開始檢查", 0, True)

            If Not IO.File.Exists(strfilepath + "\" + files(i)) Then
                pg.set_data("檢查核分檔是否存在", "標準答案檔不存在", id, False)
                bolANSFileMissing = True
                Exit Sub
            End If
        Next
        pg.set_data("檢查核分檔是否存在", "完成", id, False)
    End Sub

    ''' <summary>
    ''' Builds an answer path inside the given folder from the folder's own name: its first two
    ''' characters, an "A", its last two characters, then an extension chosen by intFileType. For
    ''' type 1 the extension also depends on the module's current subject. E.g. "D:\Ans\XL03\" gives
    ''' "D:\Ans\XL03\XLA03.xls_" for Excel type 1, and "D:\Ans\XL03\XLA03.ans" for type 2.
    ''' </summary>
    Private Function GetSTDAnsFileName(ByVal tmpSTDAnsFilePath As String, ByVal intFileType As Integer) As String
        Dim strFileCtl As String
        ' Removing a trailing backslash makes the last split element the folder name instead of an
        ' empty string.
        If Right(tmpSTDAnsFilePath.Trim, 1) = "\" Then
            tmpSTDAnsFilePath = tmpSTDAnsFilePath.Trim.Substring(0, tmpSTDAnsFilePath.Trim.Length - 1)
        End If

        Dim tmparr As String() = tmpSTDAnsFilePath.Split("\")

        Select Case intFileType
            Case 1 'tmpARGs.Std_ANSFile1
                ' Reads the module field, so SubjectName must be set before the call, as
                ' GetExamLibINFO does; both spellings of each subject are accepted.
                Select Case stcExamLibScore.SubjectName.ToUpper
                    Case "EXCEL 2013", "EXCEL2013"
                        strFileCtl = ".xls_"
                    Case "WORD 2013", "WORD2013"
                        strFileCtl = ".doc_"
                    Case "POWERPOINT 2013", "POWERPOINT2013"
                        strFileCtl = ".ppt_"
                    Case "ACCESS 2013", "ACCESS2013"
                        strFileCtl = ".accd_"
                End Select
            Case 2 'tmpARGs.Std_ANSFile2
                strFileCtl = ".ans"
        End Select
        GetSTDAnsFileName = tmpSTDAnsFilePath & "\" & Left(tmparr(UBound(tmparr)), 2) & "A" & Right(tmparr(UBound(tmparr)), 2) & strFileCtl
    End Function

    ''' <summary>
    ''' One exam attempt: parsed command-line values, the derived answer paths and file lists, and
    ''' the scores from GetScore. strFile and _strFile hold the same comma-separated names, with
    ''' normal and with underscore extensions respectively.
    ''' </summary>
    Structure ExamLibINFO
        Public PersonalID As String
        Public NameChi As String
        Public ExamType As String
        Public SubjectName As String
        Public ClassNo As String
        Public ClassName As String
        Public ExamLibNo As String
        Public ExamLibName As String
        Public Std_ANSFile1 As String
        Public Std_ANSFile2 As String
        Public Stu_ANSFile As String
        Public strFile As String
        Public _strFile As String
        ''' <summary>
        ''' True for type Y and False for type N; only the PowerPoint scorer receives it.
        ''' </summary>
        Public ISReplaceANSContent As Boolean
        Public ExamPlaceNo As String
        Public ExamNo As String
        ''' <summary>
        ''' Full marks reported by the scorer as eScore.
        ''' </summary>
        Public Scoreconfiguration As Single
        ''' <summary>
        ''' Target marks for type Y, taken from field 8; GetExamScore scales RealScore to it.
        ''' </summary>
        Public ScoreconfigurationForExam As Single
        ''' <summary>
        ''' Marks awarded by the scorer, reported as Score.
        ''' </summary>
        Public RealScore As Single
        ''' <summary>
        ''' Scaled score, computed for type Y only.
        ''' </summary>
        Public ExamScore As Single
        Public outputStr As String
    End Structure

    ''' <summary>
    ''' Fields 8 and 9 mean different things by type. They are always stored as ExamLibName and
    ''' ClassName. For type Y, field 8 is also parsed as ScoreconfigurationForExam, field 9 is
    ''' stored as ExamPlaceNo, and field 10 as ExamNo.
    ''' </summary>
    Private Sub GetExamLibINFO(ByVal tmpCommand As String, ByRef stcExamLibScore As ExamLibINFO)
        Dim strarr() As String = tmpCommand.Split("|")
        stcExamLibScore.PersonalID = strarr(1).ToString
        stcExamLibScore.NameChi = strarr(2).ToString
        ' Upper-cased so the "Y" and "N" tests match either case.
        stcExamLibScore.ExamType = strarr(0).ToString.ToUpper
        stcExamLibScore.SubjectName = strarr(3).ToString.ToUpper
        stcExamLibScore.ClassNo = strarr(4).ToString
        stcExamLibScore.ClassName = strarr(9).ToString
        stcExamLibScore.ExamLibName = strarr(8).ToString
        Select Case stcExamLibScore.ExamType
            Case "Y"
                stcExamLibScore.ExamLibNo = strarr(5).ToString
                stcExamLibScore.ISReplaceANSContent = True
            Case "N"
                ' For type N the question number is the exam name's first space-separated word,
                ' e.g. "03 Sales" gives "03".
                Dim strarrem() As String = stcExamLibScore.ExamLibName.Split(" ")
                stcExamLibScore.ExamLibNo = strarrem(0).ToString
                stcExamLibScore.ISReplaceANSContent = False
        End Select
        ' SubjectName is already set by this point, which GetSTDAnsFileName needs to pick the
        ' extension.
        stcExamLibScore.Std_ANSFile1 = GetSTDAnsFileName(strarr(6).ToString, 1) '標準答案加密檔
        stcExamLibScore.Std_ANSFile2 = GetSTDAnsFileName(strarr(6).ToString, 2) '標準答案解密檔
        ' Stu_ANSFile is kept ending in a backslash, so in GetScore its Directory is the student
        ' folder itself.
        If Right(strarr(7).Trim, 1) = "\" Then
            stcExamLibScore.Stu_ANSFile = strarr(7).ToString
        Else
            stcExamLibScore.Stu_ANSFile = strarr(7).ToString & "\"
        End If

        ' Both spellings become the spaced form, which the logs show and STD_Score.AP stores.
        Select Case stcExamLibScore.SubjectName.ToUpper
            Case "EXCEL 2013", "EXCEL2013"
                stcExamLibScore.SubjectName = "EXCEL 2013"
            Case "WORD 2013", "WORD2013"
                stcExamLibScore.SubjectName = "WORD 2013"
            Case "POWERPOINT 2013", "POWERPOINT2013"
                stcExamLibScore.SubjectName = "POWERPOINT 2013"
            Case "ACCESS 2013", "ACCESS2013"
                stcExamLibScore.SubjectName = "ACCESS 2013"
        End Select

        If stcExamLibScore.ExamType.ToUpper = "Y" Then
            stcExamLibScore.ExamPlaceNo = strarr(9).ToString
            stcExamLibScore.ExamNo = strarr(10).ToString
            ' CSng throws if field 8 is not numeric.
            stcExamLibScore.ScoreconfigurationForExam = CSng(strarr(8).ToString)
        End If

    End Sub

    ''' <summary>
    ''' Scales earned marks to the exam's target marks and rounds halves away from zero. Target 20,
    ''' full 100 and earned 83 give 16.6, rounded to 17; earned 62.5 gives 12.5, rounded to 13. A
    ''' failed conversion, such as full marks of 0 producing Infinity or NaN, is swallowed and 0 is
    ''' returned.
    ''' </summary>
    Private Function GetExamScore(ByVal tmpScoreconfiguration As Single, ByVal tmpRealScore As Single, ByVal tmpScoreconfigurationForExam As Single) As Single
        Dim tmpexamscore As Single

        Try
            tmpexamscore = CInt(Math.Round((tmpScoreconfigurationForExam * (tmpRealScore / tmpScoreconfiguration)), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception
        End Try
        Return tmpexamscore
    End Function

    ''' <summary>
    ''' Runs the scorer for the subject. It gets the student folder with the normal-extension names
    ''' (strFile), the answer folder with the underscore-extension names (_strFile), the scoring
    ''' file, the question number, and the progress form's table and bar. After execScore the record
    ''' takes outputStr, eScore as full marks and Score as earned marks.
    ''' </summary>
    Private Sub GetScore(ByRef tmpARGs As ExamLibINFO)
        Dim tmproot As String = ""
        tmproot = Application.StartupPath
        pg.root = tmproot

        Select Case tmpARGs.SubjectName.ToUpper
            Case "EXCEL 2013", "EXCEL2013"
                Dim excel As New VelteFen.CSFEXCEL2013

                excel.AppPath = System.Windows.Forms.Application.StartupPath & "\"
                ' Stu_ANSFile ends in a backslash, so its Directory is that folder; Std_ANSFile1
                ' is a file path, so its Directory is the folder holding it.
                excel.sXlsxPath = (New IO.FileInfo(tmpARGs.Stu_ANSFile)).Directory.FullName
                excel.aXlsxPath = (New IO.FileInfo(tmpARGs.Std_ANSFile1)).Directory.FullName
                excel.sXlsxFile = tmpARGs.strFile
                excel.aXlsxFile = tmpARGs._strFile
                excel.ansFile = tmpARGs.Std_ANSFile2
                excel.msg_dt = pg.dt
                excel.examin_number = tmpARGs.ExamLibNo
                excel.progress = pg.pg
                Try
                    excel.execScore()
                    tmpARGs.outputStr = excel.outputStr
                    tmpARGs.Scoreconfiguration = excel.eScore
                    tmpARGs.RealScore = excel.Score
                Finally
                    ' Inside Finally, so the scorer is closed and leftover files are deleted even
                    ' when execScore throws.
                    excel.Close()
                    Call KillFile(excel.aXlsxPath, excel.sXlsxPath)
                End Try
            Case "WORD 2013", "WORD2013"
                Dim Docx As New VelteFen.CSFWORD2013

                Docx.AppPath = System.Windows.Forms.Application.StartupPath & "\"
                Docx.sDocxPath = (New IO.FileInfo(tmpARGs.Stu_ANSFile)).Directory.FullName
                Docx.aDocxPath = (New IO.FileInfo(tmpARGs.Std_ANSFile1)).Directory.FullName
                Docx.sDocxFile = tmpARGs.strFile
                Docx.aDocxFile = tmpARGs._strFile
                Docx.ansFile = tmpARGs.Std_ANSFile2
                Docx.msg_dt = pg.dt
                Docx.examin_number = tmpARGs.ExamLibNo
                ' Only the Word scorer receives the exam type, as the string "Y" or "N".
                Docx.ISBatchScore = tmpARGs.ExamType
                Docx.progress = pg.pg
                Try
                    Docx.execScore()
                    tmpARGs.outputStr = Docx.outputStr
                    tmpARGs.Scoreconfiguration = Docx.eScore
                    tmpARGs.RealScore = Docx.Score
                Finally
                    Docx.Close()
                    Call KillFile(Docx.aDocxPath, Docx.sDocxPath)
                End Try
            Case "POWERPOINT 2013", "POWERPOINT2013"
                Dim PowerPnt As New VelteFen.CSFPPT2013
                PowerPnt.AppPath = System.Windows.Forms.Application.StartupPath & "\"
                PowerPnt.sPptxPath = (New IO.FileInfo(tmpARGs.Stu_ANSFile)).Directory.FullName
                PowerPnt.aPptxPath = (New IO.FileInfo(tmpARGs.Std_ANSFile1)).Directory.FullName
                PowerPnt.sPptxFile = tmpARGs.strFile
                PowerPnt.aPptxFile = tmpARGs._strFile
                PowerPnt.ansFile = tmpARGs.Std_ANSFile2
                ' Only the PowerPoint scorer receives ISReplaceANSContent.
                PowerPnt.ISReplaceANSContent = tmpARGs.ISReplaceANSContent
                PowerPnt.msg_dt = pg.dt
                PowerPnt.examin_number = tmpARGs.ExamLibNo
                PowerPnt.progress = pg.pg
                Try
                    PowerPnt.execScore()
                    tmpARGs.outputStr = PowerPnt.outputStr
                    tmpARGs.Scoreconfiguration = PowerPnt.eScore
                    tmpARGs.RealScore = PowerPnt.Score
                Finally
                    PowerPnt.Close()
                    Call KillFile(PowerPnt.aPptxPath, PowerPnt.sPptxPath)
                End Try
            Case "ACCESS 2013", "ACCESS2013"
                Dim Accd As New VelteFen.CSFACCESS2013
                Accd.AppPath = System.Windows.Forms.Application.StartupPath & "\"
                Accd.sAcdbPath = (New IO.FileInfo(tmpARGs.Stu_ANSFile)).Directory.FullName
                Accd.aAcdbPath = (New IO.FileInfo(tmpARGs.Std_ANSFile1)).Directory.FullName
                Accd.sAcdbFile = tmpARGs.strFile
                Accd.aAcdbFile = tmpARGs._strFile
                Accd.ansFile = tmpARGs.Std_ANSFile2
                Accd.msg_dt = pg.dt
                Accd.examin_number = tmpARGs.ExamLibNo
                Accd.progress = pg.pg
                Try
                    Accd.execScore()
                    tmpARGs.outputStr = Accd.outputStr
                    tmpARGs.Scoreconfiguration = Accd.eScore
                    tmpARGs.RealScore = Accd.Score
                Finally
                    Accd.Close()
                    Call KillFile(Accd.aAcdbPath, Accd.sAcdbPath)
                End Try
        End Select
        ' Only type Y is rescaled; for type N ExamScore stays 0.
        If tmpARGs.ExamType = "Y" Then
            tmpARGs.ExamScore = GetExamScore(tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ScoreconfigurationForExam)
        End If

        pg.lab.Text &= "，評分完成"
        ' Restores the cursor set at the start of Main.
        System.Windows.Forms.Cursor.Current = Cursors.Default


    End Sub

    ''' <summary>
    ''' Type Y appends to T3OAScore.Log in the program folder, including the scaled score; type N
    ''' overwrites Score.txt in the student folder. Both use the system's default ANSI encoding.
    ''' </summary>
    Private Sub WriteScoreLog(ByRef tmpARGs As ExamLibINFO)
        Dim file1 As System.IO.StreamWriter = Nothing
        Select Case tmpARGs.ExamType
            Case "Y"
                file1 = New System.IO.StreamWriter(Application.StartupPath & "\T3OAScore.Log", True, System.Text.Encoding.Default)
                file1.WriteLine("受測人員帳號：" & tmpARGs.PersonalID & "，受測人員姓名：" & tmpARGs.NameChi & "，受測梯次：" & tmpARGs.ExamNo)
                file1.WriteLine("本次評分題號：" & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題")
                file1.WriteLine("評分日期:" & Date.Now)

                file1.WriteLine(tmpARGs.outputStr)
                file1.WriteLine("本題原始配分:" & tmpARGs.Scoreconfiguration & "，實得總分為" & tmpARGs.RealScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore)
            Case "N"
                file1 = New System.IO.StreamWriter(tmpARGs.Stu_ANSFile & "\Score.txt", False, System.Text.Encoding.Default)
                file1.WriteLine("本次評分題號：" & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題")
                file1.WriteLine("評分日期:" & Date.Now)

                file1.WriteLine(tmpARGs.outputStr)
                file1.WriteLine("本題原始配分:" & tmpARGs.Scoreconfiguration & "，實得總分為" & tmpARGs.RealScore)
        End Select
        ' The blank line separates entries in the appended log.
        file1.WriteLine("")
        file1.Close()
    End Sub

    ''' <summary>
    ''' Appends error details to a log in the program folder named yyyyMMdd_ID.log, or
    ''' yyyyMMdd_ID_ExamNo.log for type Y; for any other type FileName stays unset and nothing is
    ''' written.
    ''' </summary>
    Private Sub WriteErrorLog(ByRef tmpARGs As ExamLibINFO, ByVal tmpCommand As String, ByVal tmpEX As Exception)
        Dim FileName As String
        Dim file1 As System.IO.StreamWriter = Nothing

        Select Case tmpARGs.ExamType
            Case "Y"
                FileName = Date.Today.ToString("yyyyMMdd_") + tmpARGs.PersonalID + "_" + tmpARGs.ExamNo + ".log"
            Case "N"
                FileName = Date.Today.ToString("yyyyMMdd_") + tmpARGs.PersonalID + ".log"
        End Select

        If FileName <> Nothing Then
            file1 = New System.IO.StreamWriter(Application.StartupPath & "\" & FileName, True, System.Text.Encoding.Default)
            file1.WriteLine("本次評分題號：" & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題")

            file1.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

            file1.WriteLine("錯誤訊息:" & tmpEX.Message.ToString)
            file1.WriteLine("錯誤物件:" & tmpEX.Source.ToString)
            file1.WriteLine("錯誤類型:" & tmpEX.GetType.ToString)
            file1.WriteLine("參考資料:" & tmpCommand.ToString)
            file1.WriteLine("進階錯誤訊息:")
            file1.WriteLine(tmpEX.StackTrace.ToString)
            file1.WriteLine("")

            file1.Close()
        End If

    End Sub

    ''' <summary>
    ''' Type Y inserts the scaled score into OAANS in Temp\ans.mdb with status Y. Type N inserts
    ''' full and earned marks into STD_Score in TQCscore.mdb, with TestDay taken from the database's
    ''' Now(). Values bind to the ? placeholders by position, so argument order must match the
    ''' column list.
    ''' </summary>
    Private Sub SaveScore(ByVal tmpARGs As ExamLibINFO)
        Dim strCNans, strCNScore As String
        strCNans = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\Temp\ans.mdb" & ";Persist Security Info=False;Jet OLEDB:Database Password=YOUR_ANS_DB_PASSWORD"
        strCNScore = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\TQCscore.mdb" & ";Persist Security Info=False;Jet OLEDB:Database Password=YOUR_SCORE_DB_PASSWORD"

        Select Case tmpARGs.ExamType
            Case "Y"
                RunSQLCommand("Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values(?,?,?,?,?,'Y')", strCNans, _
                              tmpARGs.ExamPlaceNo, tmpARGs.ExamNo, tmpARGs.PersonalID, _
                              tmpARGs.ExamLibNo, Val(tmpARGs.ExamScore))
            Case "N"
                RunSQLCommand("Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values(?,?,?,?,?,?,?,Now())", strCNScore, _
                              tmpARGs.SubjectName, tmpARGs.ExamLibNo, tmpARGs.PersonalID, _
                              tmpARGs.NameChi, tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ClassName)

        End Select
    End Sub

    ''' <summary>
    ''' Opens a connection, adds one parameter per value in order with "" in place of Nothing, and
    ''' executes the statement; the result is always Nothing. Using closes the connection even when
    ''' the statement throws.
    ''' </summary>
    Private Function RunSQLCommand(ByVal tmpSQL As String, ByVal tmpCN As String, ByVal ParamArray tmpValues() As Object) As Object
        Using oleconn As New OleDbConnection(tmpCN)
            oleconn.Open()
            Dim oleCmd As New OleDbCommand(tmpSQL, oleconn)
            For Each tmpValue As Object In tmpValues
                ' OLE DB ignores the parameter name; only the order of the AddWithValue calls
                ' matters.
                oleCmd.Parameters.AddWithValue("?", If(tmpValue, ""))
            Next
            oleCmd.ExecuteNonQuery()
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Kills every running process whose executable name matches the subject's Office application.
    ''' </summary>
    Private Sub KillOfficeProcess(ByVal tmpARGs As ExamLibINFO)
        Dim oproc() As System.Diagnostics.Process
        Select Case tmpARGs.SubjectName
            Case "EXCEL 2013", "EXCEL2013"
                oproc = System.Diagnostics.Process.GetProcessesByName("EXCEL")
            Case "WORD 2013", "WORD2013"
                oproc = System.Diagnostics.Process.GetProcessesByName("WINWORD")
            Case "POWERPOINT 2013", "POWERPOINT2013"
                oproc = System.Diagnostics.Process.GetProcessesByName("POWERPNT")
            Case "ACCESS 2013", "ACCESS2013"
                oproc = System.Diagnostics.Process.GetProcessesByName("MSACCESS")
        End Select
        If oproc.Length > 0 Then
            Dim retval(oproc.Length - 1) As Integer
            For i As Integer = 0 To oproc.Length - 1
                oproc(i).Kill()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overwrites tmpDebug.Log in the program folder, so it holds only the latest command line.
    ''' </summary>
    Private Sub WriteDebugLog(ByVal tmpCommand As String)
        Dim file1 As System.IO.StreamWriter
        file1 = New System.IO.StreamWriter(Application.StartupPath & "\tmpDebug.Log", False, System.Text.Encoding.Default)
        file1.WriteLine(tmpCommand)
        file1.WriteLine("")

        file1.Close()
    End Sub

    ''' <summary>
    ''' Deletes leftover files by exact extension: .xxxx, .thmx and .potx in the standard answer
    ''' folder, and .abcd, .abce and .abcf in the student folder; all other files are kept.
    ''' </summary>
    Private Sub KillFile(ByVal tmpaANSPath As String, ByVal tmpsANSPath As String)
        Dim oScoreFiles As IO.FileInfo
        Dim scoreFiles() As String = System.IO.Directory.GetFiles(tmpaANSPath)
        For Each _fileName As String In scoreFiles
            oScoreFiles = New IO.FileInfo(_fileName)
            If oScoreFiles.Extension = ".xxxx" Or oScoreFiles.Extension = ".thmx" Or oScoreFiles.Extension = ".potx" Then
                System.IO.File.Delete(_fileName)
            End If
        Next

        Dim sANSFiles As IO.FileInfo

        Dim ansFiles() As String = System.IO.Directory.GetFiles(tmpsANSPath)
        For Each _fileName As String In ansFiles
            sANSFiles = New IO.FileInfo(_fileName)
            If sANSFiles.Extension = ".abcd" Or sANSFiles.Extension = ".abce" Or sANSFiles.Extension = ".abcf" Then
                System.IO.File.Delete(_fileName)
            End If
        Next
    End Sub
End Module
