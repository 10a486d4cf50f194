' Scores one exam submission passed on the command line as a pipe-separated record, or opens Form2
' when started without one. Main parses the record into the module-level stcExamLibScore, then
' runs ScoreControl once, or once per .ans file for an MO subject. Each run passes a copy of the
' record through KillOfficeProcess, DeCodeANSFile, GetScore, WriteScoreLog and SaveScore in that
' order. DeCodeANSFile fills the file lists that GetScore hands to the BRIRARIXScore scorer, and
' GetScore fills the scores that the log and database steps read. Across MO parts, stcExamLibScore
' accumulates the configured and earned totals, so only the last part writes the summary line and
' the database row.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb

Module Module1
    ''' <summary>
    ''' Replaced with a new instance at the start of each DeCodeANSFile, and disposed by GetScore or
    ''' when a file check fails.
    ''' </summary>
    Dim pg As progress
    ''' <summary>
    ''' Holds the raw argument string; it is empty when the program is started without arguments,
    ''' which is what Main tests.
    ''' </summary>
    Private strCommand As String = Command()
    ''' <summary>
    ''' Standard-side file names split from the _strFile list that DeCodeANSFile builds; its final
    ''' loop checks each of them.
    ''' </summary>
    Private files() As String = Nothing
    Private strNum As String
    Private strScoreFile As String
    Private stuans As String = ""
    Private strAnsFile As String
    Private strAnsFile1 As String
    ''' <summary>
    ''' Appended to normalized subject names and shown in labels and logs, so a subject starting
    ''' with WORD becomes "WORD 2021".
    ''' </summary>
    Private OfficeVerion As String = "2021"
    ''' <summary>
    ''' Holds the value returned by the latest set_data call that opens a check, and is handed back
    ''' to the calls that report that check's outcome.
    ''' </summary>
    Private id As Integer = -1
    Private bolEX2013 As Boolean
    Private bolWD2013 As Boolean
    Private bolPPT2013 As Boolean
    Private bolACCESS2013 As Boolean
    ''' <summary>
    ''' Shared record: GetExamLibINFO fills it from the command line, Main rewrites its file names
    ''' for each part, and GetScore adds each part's configured and earned scores to it, so it
    ''' carries the running totals for an MO subject.
    ''' </summary>
    Private stcExamLibScore As ExamLibINFO


    ''' <summary>
    ''' Describes one scoring job. ScoreControl receives a copy, so changes its ByRef helpers make
    ''' are seen by the later steps of the same run but not by the next part.
    ''' </summary>
    Public Structure ExamLibINFO
        Dim PersonalID As String
        Dim NameChi As String
        Dim ExamType As String
        Dim SubjectName As String
        Dim ClassNo As String
        Dim ClassName As String
        Dim ExamLibNo As String
        Dim ExamLibName As String
        ''' <summary>
        ''' Standard answer document with an underscore extension such as .xls_; its folder is used
        ''' as the standard folder for checks and scoring.
        ''' </summary>
        Dim Std_ANSFile1 As String
        ''' <summary>
        ''' Path of the .ans file; the number of .ans files in its folder sets how many MO parts are
        ''' scored.
        ''' </summary>
        Dim Std_ANSFile2 As String
        ''' <summary>
        ''' Student folder, ending with a backslash after parsing; its last folder name decides
        ''' whether the subject is MO.
        ''' </summary>
        Dim Stu_ANSFile As String
        ''' <summary>
        ''' Comma-separated student-side names with normal extensions such as docx, xlsx or pptx.
        ''' </summary>
        Dim strFile As String
        ''' <summary>
        ''' The same list with the underscore extensions used in the standard folder.
        ''' </summary>
        Dim _strFile As String
        Dim ISReplaceANSContent As Boolean
        Dim ExamPlaceNo As String   '考場編號
        Dim ExamNo As String        '座號
        ''' <summary>
        ''' Configured points of the part just scored; on stcExamLibScore it is the sum over parts.
        ''' </summary>
        Dim Scoreconfiguration As Single
        ''' <summary>
        ''' Exam points taken from field 8 for type Y; GetExamScore scales the earned score to it.
        ''' </summary>
        Dim ScoreconfigurationForExam As Single
        Dim RealScore As Integer
        Dim ExamScore As Integer
        ''' <summary>
        ''' Only accumulated on stcExamLibScore, where it is the earned score summed over parts.
        ''' </summary>
        Dim TotalScore As Integer
        Dim outputStr As String
        Dim IsMO As Boolean
        ''' <summary>
        ''' First two characters of the first .ans file name, such as EX, WP or PP.
        ''' </summary>
        Dim PreSubjectNo As String
        ''' <summary>
        ''' One-based index of the MO part being scored; 0 outside the MO loop.
        ''' </summary>
        Dim SubExamLibNo As Integer
    End Structure

    Sub Main()
        ' Started with no arguments, the program opens its scoring and encoding window.
        If strCommand = "" Then
            Application.Run(New Form2)
            Exit Sub
        End If
        Cursor.Current = Cursors.WaitCursor          '現在鼠標
        Try
            ' The raw argument string is logged with a timestamp before parsing, so a malformed
            ' record can still be seen in tmpDebug.Log.
            myWriteLog(Environment.NewLine & DateTime.Now.ToString & Environment.NewLine & strCommand)

            GetExamLibINFO(strCommand)
            If stcExamLibScore.IsMO Then
                ' The upper bound is evaluated once, before Std_ANSFile2 is rewritten, so the part
                ' count comes from the folder of the original .ans path, and the rewritten paths
                ' keep that folder.
                For i As Integer = 1 To GetANSFileCount(stcExamLibScore.Std_ANSFile2)
                    stcExamLibScore.SubExamLibNo = i
                    ' GetReGroupFileName keeps only the folder and extension of its input, so
                    ' feeding back the previous part's name is enough to build the next one.
                    stcExamLibScore.Std_ANSFile1 = GetReGroupFileName(stcExamLibScore.Std_ANSFile1, i)
                    stcExamLibScore.Std_ANSFile2 = GetReGroupFileName(stcExamLibScore.Std_ANSFile2, i)
                    ' SubExamLibNo is set first so that WriteScoreLog and SaveScore can tell the
                    ' first and last parts apart.
                    ScoreControl(stcExamLibScore)
                Next
            Else
                ScoreControl(stcExamLibScore)
            End If

        Catch ex As Exception
            ' Reached only by failures outside ScoreControl, such as a record with too few fields
            ' during parsing.
            WriteErrorLog(ex, "Main()")
        End Try


    End Sub

    ''' <summary>
    ''' Splits the record on "|": field 0 exam type, 1 ID, 2 name, 3 subject, 4 class number, 5 exam
    ''' number for Y, 6 standard folder, 7 student folder, 8 exam name (also the exam points for Y),
    ''' 9 class name (also ExamPlaceNo for Y), 10 ExamNo for Y. Type Y needs eleven fields and type
    ''' N ten, otherwise indexing throws.
    ''' </summary>
    Private Sub GetExamLibINFO(ByVal tmpCommand As String)
        Dim stmp As String() = tmpCommand.Split("|")
        stcExamLibScore.PersonalID = stmp(1).ToString
        stcExamLibScore.NameChi = stmp(2).ToString
        stcExamLibScore.ExamType = stmp(0).ToString.ToUpper
        stcExamLibScore.SubjectName = stmp(3).ToString.ToUpper
        ' Any subject with one of these prefixes is normalized, so "WORD 2016" becomes "WORD
        ' 2021".
        If stcExamLibScore.SubjectName.ToUpper.StartsWith("EXCEL") Then stcExamLibScore.SubjectName = "EXCEL " & OfficeVerion
        If stcExamLibScore.SubjectName.ToUpper.StartsWith("WORD") Then stcExamLibScore.SubjectName = "WORD " & OfficeVerion
        If stcExamLibScore.SubjectName.ToUpper.StartsWith("POWERPOINT") Then stcExamLibScore.SubjectName = "POWERPOINT " & OfficeVerion

        stcExamLibScore.ClassNo = stmp(4).ToString
        stcExamLibScore.ClassName = stmp(9).ToString
        stcExamLibScore.ExamLibName = stmp(8).ToString
        ' ISReplaceANSContent is later passed only to the PowerPoint scorer.
        Select Case stcExamLibScore.ExamType
            Case "Y"
                stcExamLibScore.ExamLibNo = stmp(5).ToString
                stcExamLibScore.ISReplaceANSContent = True
            Case "N"
                ' For type N the exam number is the first space-separated token of the exam name,
                ' so "03 xxx" gives "03".
                Dim stmpLibNo As String() = stcExamLibScore.ExamLibName.Split(" ")
                stcExamLibScore.ExamLibNo = stmpLibNo(0).ToString
                stcExamLibScore.ISReplaceANSContent = False
        End Select

        ' Subject, exam type and exam number must be set before these calls, because
        ' GetSTDAnsFileName reads them from stcExamLibScore.
        stcExamLibScore.Std_ANSFile1 = GetSTDAnsFileName(stmp(6).ToString, 1)
        stcExamLibScore.Std_ANSFile2 = GetSTDAnsFileName(stmp(6).ToString, 2)
        ' Adds the backslash when it is missing, so C:\stu\MO01 becomes C:\stu\MO01\; the MO test
        ' and the subject-number lookups rely on the empty last segment this produces.
        If Microsoft.VisualBasic.Right(stmp(7).Trim, 1) = "\" Then
            stcExamLibScore.Stu_ANSFile = stmp(7).ToString
        Else
            stcExamLibScore.Stu_ANSFile = stmp(7).ToString & "\"
        End If

        ' Must follow the Stu_ANSFile assignment, because the MO test reads the student folder and
        ' not its argument.
        stcExamLibScore.IsMO = GetIsMOSubject(stcExamLibScore.Std_ANSFile1)
        stcExamLibScore.PreSubjectNo = GetPreSubjectNo(stcExamLibScore.Std_ANSFile1)

        If stcExamLibScore.ExamType.ToUpper = "Y" Then
            stcExamLibScore.ExamPlaceNo = stmp(9).ToString
            stcExamLibScore.ExamNo = stmp(10).ToString
            ' Converts the text field to Single; non-numeric text throws and ends the job in
            ' Main's handler.
            stcExamLibScore.ScoreconfigurationForExam = (stmp(8).ToString)
        End If

    End Sub


    ''' <summary>
    ''' Runs the five steps on a copy of the record. A throw from any step skips all later steps, so
    ''' a failed check or scoring error leaves no log lines and no database row for that part.
    ''' </summary>
    Public Sub ScoreControl(ByVal tmpArgs As ExamLibINFO)
        Try
            KillOfficeProcess(tmpArgs)
            DeCodeANSFile(tmpArgs)
            GetScore(tmpArgs)
            WriteScoreLog(tmpArgs)
            SaveScore(tmpArgs)
        Catch ex As Exception
            WriteErrorLog(ex, "ScoreControl()")
        End Try

    End Sub


    ''' <summary>
    ''' Ends running Excel, Word or PowerPoint processes for the subject before scoring; for an MO
    ''' subject the part's PreSubjectNo of EX, WP or PP chooses the process instead.
    ''' </summary>
    Private Sub KillOfficeProcess(ByVal tmpARGs As ExamLibINFO)
        Dim myProcess As Process()
        If tmpARGs.SubjectName.StartsWith("EXCEL") Then myProcess = System.Diagnostics.Process.GetProcessesByName("EXCEL")
        If tmpARGs.SubjectName.StartsWith("WORD") Then myProcess = System.Diagnostics.Process.GetProcessesByName("WINWORD")
        If tmpARGs.SubjectName.StartsWith("POWERPOINT") Then myProcess = System.Diagnostics.Process.GetProcessesByName("POWERPNT")
        If tmpARGs.IsMO Then
            Select Case tmpARGs.PreSubjectNo
                Case "EX" : myProcess = System.Diagnostics.Process.GetProcessesByName("EXCEL")
                Case "WP" : myProcess = System.Diagnostics.Process.GetProcessesByName("WINWORD")
                Case "PP" : myProcess = System.Diagnostics.Process.GetProcessesByName("POWERPNT")


            End Select
        End If
        If myProcess.Length > 0 Then
            Dim myProceArr(myProcess.Length - 1) As Integer
            For Each tmpProc In myProcess
                ' A process that cannot be ended is logged, and the remaining ones are still
                ' tried.
                Try
                    tmpProc.Kill()
                Catch ex As Exception
                    WriteErrorLog(ex, "KillOfficeProcess() Procs counts = " & myProcess.Length.ToString)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks that the .ans file exists, builds the student list (strFile) and the standard list
    ''' (_strFile) on the ByRef copy, then checks that each standard file exists in Std_ANSFile1's
    ''' folder. Extensions map docx to doc_, xlsx to xls_, pptx to ppt_, potx to pot_ and thmx to
    ''' thm_.
    ''' </summary>
    Private Sub DeCodeANSFile(ByRef tmpARGs As ExamLibINFO)
        pg = New progress
        If tmpARGs.IsMO Then
            Select Case tmpARGs.ExamType
                Case "N" : pg.lab.Text = "目前正在評 Microsoft Office " & OfficeVerion & " 第 " & tmpARGs.ExamLibName
                Case "Y" : pg.lab.Text = "目前正在評 Microsoft Office " & OfficeVerion
            End Select
        Else
            Select Case tmpARGs.ExamType
                Case "N" : pg.lab.Text = "目前正在評 " & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題"
                Case "Y" : pg.lab.Text = "目前正在評 " & tmpARGs.SubjectName
            End Select

        End If

        Try
            pg.dt.Clear()
        Catch ex As Exception
        End Try

        pg.Show()
        id = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True)
        If Not System.IO.File.Exists(tmpARGs.Std_ANSFile2) Then
            pg.set_data("檢查核分檔是否存在", "核分檔不存在", id, False)
            ' Thrown, so that ScoreControl logs it and neither scores nor saves this part.
            pg.Dispose()
            Throw New FileNotFoundException("核分檔不存在", tmpARGs.Std_ANSFile2)
        End If

        pg.set_data("檢查核分檔是否存在", "完成", id, False)
        ' The names from anw.files, read after SrcFile is set, are used as-is for type N. For Word
        ' and PowerPoint type Y, the number of names decides between the single-name and
        ' multi-name paths.
        Dim anw As New BRIRARIX_rsa.anw
        Dim sArr As String()
        If tmpARGs.SubjectName.StartsWith("EXCEL") Then
            '如果是EXCEL
            anw.SrcFile = tmpARGs.Std_ANSFile2
            Select Case tmpARGs.ExamType
                Case "N"
                    anw.SrcFile = tmpARGs.Std_ANSFile2
                    tmpARGs.strFile = anw.files
                    ' Type N takes the names as listed, so EXA03.xlsx gives the _strFile entry
                    ' EXA03.xls_.
                    tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                    files = tmpARGs._strFile.Split(",")
                Case Else
                    ' Type Y uses the standard document's own name, so ...\EXA03.xls_ gives
                    ' strFile EXA03.xlsx and _strFile EXA03.xls_. The module record is read here;
                    ' in the MO loop Main has already written the part's name into it.
                    sArr = stcExamLibScore.Std_ANSFile1.Replace("xls_", "xlsx").Split("\")
                    tmpARGs.strFile = sArr(sArr.Length - 1)
                    tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                    files = tmpARGs._strFile.Split(",")
            End Select


        ElseIf tmpARGs.SubjectName.StartsWith("WORD") Then
            '如果是WORD
            anw.SrcFile = tmpARGs.Std_ANSFile2
            Select Case tmpARGs.ExamType
                Case "N"
                    anw.SrcFile = tmpARGs.Std_ANSFile2
                    tmpARGs.strFile = anw.files
                    tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                    files = tmpARGs._strFile.Split(",")
                Case Else
                    ' With one name the standard document's own name is used; with several the
                    ' listed names are taken and, outside MO, renumbered.
                    If anw.files.Split(",").Length = 1 Then
                        sArr = stcExamLibScore.Std_ANSFile1.Replace("doc_", "docx").Split("\")
                        tmpARGs.strFile = sArr(sArr.Length - 1)
                        tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                        files = tmpARGs._strFile.Split(",")
                    Else
                        tmpARGs.strFile = anw.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                        files = tmpARGs._strFile.Split(",")
                        If Not tmpARGs.IsMO Then
                            tmpARGs.strFile = ""
                            For iFile As Integer = 0 To files.Length - 1
                                ' Each name needs at least five characters. A name starting with
                                ' WP that has digits at positions 3 and 4 gets those digits
                                ' replaced by the exam number padded to two, so WPA01.doc_ with
                                ' exam number 7 becomes WPA07.doc_. Other names pass through
                                ' unchanged.
                                If files(iFile).Substring(0, 2).ToUpper = "WP" And IsNumeric(files(iFile).Substring(3, 2)) Then
                                    files(iFile) = files(iFile).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & files(iFile).Substring(5, files(iFile).Length - 5)
                                    tmpARGs.strFile = tmpARGs.strFile & files(iFile) & ","
                                Else
                                    tmpARGs.strFile = tmpARGs.strFile & files(iFile) & ","
                                End If
                            Next
                            ' Drops the trailing comma, switches to docx for the student list, and
                            ' then switches back to doc_ for the standard list.
                            tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1).Replace("doc_", "docx")
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")
                        End If
                    End If
            End Select

        ElseIf tmpARGs.SubjectName.StartsWith("POWERPOINT") Then
            '如果是POWERPOINT
            anw.SrcFile = tmpARGs.Std_ANSFile2
            Select Case tmpARGs.ExamType
                Case "N"
                    anw.SrcFile = tmpARGs.Std_ANSFile2
                    tmpARGs.strFile = anw.files
                    tmpARGs._strFile = tmpARGs.strFile
                    ' IndexOf > 0 treats an extension at position 0 as absent. Each test chains
                    ' one more mapping onto _strFile, so a list mixing pptx, potx and thmx names
                    ' is converted in full.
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
                    If anw.files.Split(",").Length = 1 Then
                        ' The single standard name may carry any of the three underscore
                        ' extensions, so whichever one it has is restored.
                        If stcExamLibScore.Std_ANSFile1.IndexOf("ppt_") > 0 Then
                            sArr = stcExamLibScore.Std_ANSFile1.Replace("ppt_", "pptx").Split("\")
                        End If
                        If stcExamLibScore.Std_ANSFile1.IndexOf("pot_") > 0 Then
                            sArr = stcExamLibScore.Std_ANSFile1.Replace("pot_", "potx").Split("\")
                        End If
                        If stcExamLibScore.Std_ANSFile1.IndexOf("thm_") > 0 Then
                            sArr = stcExamLibScore.Std_ANSFile1.Replace("thm_", "thmx").Split("\")
                        End If
                        tmpARGs.strFile = sArr(sArr.Length - 1)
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
                        sArr = anw.files.Split(",")
                        tmpARGs.strFile = ""
                        tmpARGs._strFile = ""
                        For iFile As Integer = 0 To sArr.Length - 1
                            ' Uses the same renumbering as Word for names starting with PP, so
                            ' PPA01.pptx with exam number 12 becomes PPA12.pptx; unlike Word, it
                            ' also runs for MO subjects.
                            If sArr(iFile).Substring(0, 2).ToUpper = "PP" And IsNumeric(sArr(iFile).Substring(3, 2)) Then
                                sArr(iFile) = sArr(iFile).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & sArr(iFile).Substring(5, sArr(iFile).Length - 5)
                                tmpARGs.strFile = tmpARGs.strFile & sArr(iFile) & ","
                            Else
                                tmpARGs.strFile = tmpARGs.strFile & sArr(iFile) & ","
                            End If
                            ' _strFile is rebuilt name by name, so only names with one of the
                            ' three extensions are added to it.
                            If sArr(iFile).IndexOf("pptx") > 0 Then
                                tmpARGs._strFile = tmpARGs._strFile & sArr(iFile).Replace("pptx", "ppt_") & ","
                            End If
                            If sArr(iFile).IndexOf("potx") > 0 Then
                                tmpARGs._strFile = tmpARGs._strFile & sArr(iFile).Replace("potx", "pot_") & ","
                            End If
                            If sArr(iFile).IndexOf("thmx") > 0 Then
                                tmpARGs._strFile = tmpARGs._strFile & sArr(iFile).Replace("thmx", "thm_") & ","
                            End If
                        Next
                        ' Both lists end with a comma after the loop, which is trimmed here.
                        tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1)
                        tmpARGs._strFile = tmpARGs._strFile.Substring(0, tmpARGs._strFile.Length - 1)
                        files = tmpARGs._strFile.Split(",")
                    End If
            End Select
        End If

        ' Each standard file is looked up in Std_ANSFile1's folder. The first missing one disposes
        ' pg and throws, so GetScore never starts with an incomplete set.
        For iFile As Integer = 0 To files.Length - 1

            Dim di As New IO.FileInfo(tmpARGs.Std_ANSFile1)
            Dim parentPath As String = di.Directory.FullName
            Dim strANSPath As String = parentPath

            id = pg.set_data("檢查標準答案檔是否存在", "開始檢查", 0, True)
            If Not System.IO.File.Exists(strANSPath & "\" & files(iFile)) Then
                pg.set_data("檢查核分檔是否存在", "標準答案檔不存在", id, False)
                pg.Dispose()
                Throw New FileNotFoundException("標準答案檔不存在", strANSPath & "\" & files(iFile))
            End If
        Next
        pg.set_data("檢查核分檔是否存在", "完成", id, False)
    End Sub


    ''' <summary>
    ''' Hands the folders and file lists to the subject's BRIRARIXScore scorer, runs it, and records
    ''' the results twice: on the ByRef copy for this part and, summed, on stcExamLibScore. It then
    ''' deletes files with certain extensions through KillFile and computes ExamScore.
    ''' </summary>
    Private Sub GetScore(ByRef tmpARGs As ExamLibINFO)
        Try
            pg.root = Application.StartupPath
            Dim tmpArray1() As String = stcExamLibScore.Stu_ANSFile.Split("\")
            ' Uses the same test as GetIsMOSubject: the last folder of the student path, so MO01
            ' gives MO.
            Dim strSubjectNo As String = tmpArray1(tmpArray1.Length - 2).Substring(0, 2)
            If tmpARGs.SubjectName.StartsWith("EXCEL") Then
                Dim ecScore As New BRIRARIXScore.CSFEXCEL2021
                ecScore.AppPath = Application.StartupPath & "\"
                ' Stu_ANSFile ends with a backslash, so its FileInfo directory is the student
                ' folder itself; C:\stu\WP03\ gives C:\stu\WP03.
                ecScore.sXlsxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                ecScore.aXlsxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                ' The student side gets the normal extensions and the standard side gets the
                ' underscore ones.
                ecScore.sXlsxFile = tmpARGs.strFile
                ecScore.aXlsxFile = tmpARGs._strFile
                ecScore.ansFile = tmpARGs.Std_ANSFile2
                ecScore.msg_dt = pg.dt
                ecScore.examin_number = tmpARGs.ExamLibNo
                ecScore.progress = pg.pg
                Try
                    ecScore.execScore()
                Catch
                    pg.Dispose()
                    ecScore.Close()
                    Throw
                End Try
                tmpARGs.outputStr = ecScore.outputStr
                tmpARGs.Scoreconfiguration = ecScore.eScore
                tmpARGs.RealScore = ecScore.Score
                ' Totals accumulate across MO parts, while RealScore is overwritten, so for a
                ' non-MO run the module values equal that part's values.
                stcExamLibScore.Scoreconfiguration += ecScore.eScore
                stcExamLibScore.TotalScore += ecScore.Score
                stcExamLibScore.RealScore = ecScore.Score
                ecScore.progress.Value = pg.pg.Maximum
                ecScore.progress.Dispose()
                pg.Dispose()
                ecScore.Close()
                ' Runs only after a successful score, on the standard folder and the student
                ' folder.
                KillFile(ecScore.aXlsxPath, ecScore.sXlsxPath)
            ElseIf tmpARGs.SubjectName.StartsWith("WORD") Then
                Dim wdScore As New BRIRARIXScore.CSFWORD2021

                wdScore.AppPath = Application.StartupPath & "\"
                wdScore.sDocxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                wdScore.aDocxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                wdScore.sDocxFile = tmpARGs.strFile
                wdScore.aDocxFile = tmpARGs._strFile
                wdScore.ansFile = tmpARGs.Std_ANSFile2
                wdScore.msg_dt = pg.dt
                wdScore.examin_number = tmpARGs.ExamLibNo
                wdScore.progress = pg.pg
                Try
                    wdScore.execScore()
                Catch
                    pg.Dispose()
                    wdScore.Close()
                    Throw
                End Try
                tmpARGs.outputStr = wdScore.outputStr
                tmpARGs.Scoreconfiguration = wdScore.eScore
                tmpARGs.RealScore = wdScore.Score
                stcExamLibScore.Scoreconfiguration += wdScore.eScore
                stcExamLibScore.TotalScore += wdScore.Score
                stcExamLibScore.RealScore = wdScore.Score
                wdScore.progress.Value = pg.pg.Maximum
                wdScore.progress.Dispose()
                pg.Dispose()
                wdScore.Close()
                KillFile(wdScore.aDocxPath, wdScore.sDocxPath)

            ElseIf tmpARGs.SubjectName.StartsWith("POWERPOINT") Then
                Dim pptScore As New BRIRARIXScore.CSFPPT2021

                pptScore.AppPath = Application.StartupPath & "\"
                pptScore.sPptxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                pptScore.aPptxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                pptScore.sPptxFile = tmpARGs.strFile
                pptScore.aPptxFile = tmpARGs._strFile
                pptScore.ansFile = tmpARGs.Std_ANSFile2
                pptScore.ISReplaceANSContent = tmpARGs.ISReplaceANSContent
                pptScore.msg_dt = pg.dt
                pptScore.examin_number = tmpARGs.ExamLibNo
                pptScore.progress = pg.pg
                Try
                    pptScore.execScore()
                Catch
                    pg.Dispose()
                    pptScore.Close()
                    Throw
                End Try
                tmpARGs.outputStr = pptScore.outputStr
                tmpARGs.Scoreconfiguration = pptScore.eScore
                tmpARGs.RealScore = pptScore.Score
                stcExamLibScore.Scoreconfiguration += pptScore.eScore
                stcExamLibScore.TotalScore += pptScore.Score
                stcExamLibScore.RealScore = pptScore.Score
                pptScore.progress.Value = pg.pg.Maximum
                pptScore.progress.Dispose()

                pg.Dispose()
                pptScore.Close()
                KillFile(pptScore.aPptxPath, pptScore.sPptxPath)
            End If

            ' For MO subjects the exam score uses the running totals, so it reaches its final
            ' value only once the last part has been added. Type N outside MO leaves ExamScore at
            ' 0, and no later step for type N reads it.
            If tmpARGs.ExamType = "N" AndAlso strSubjectNo = "MO" Then tmpARGs.ExamScore = GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam)

            If tmpARGs.ExamType = "Y" Then
                If strSubjectNo = "MO" Then
                    tmpARGs.ExamScore = GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam)
                Else
                    ' Non-MO type Y rescales this part alone; for example, 30 earned of 40
                    ' configured with 20 exam points gives 15.
                    tmpARGs.ExamScore = GetExamScore(tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ScoreconfigurationForExam)
                End If
            End If
            pg.lab.Text &= "，評分完成"
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            ' The message is shown and the exception rethrown, so ScoreControl still logs it and
            ' skips the later steps.
            MessageBox.Show(ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the standard document path (type 1) or the .ans path (type 2) inside the given
    ''' folder. The lookup on the next lines needs at least one .ans file somewhere under the
    ''' folder, whatever the subject; otherwise the name lookup throws.
    ''' </summary>
    Private Function GetSTDAnsFileName(ByVal tmpSTDAnsFilePath As String, ByVal intFileType As Integer) As String
        Dim strFileName As String
        Dim strExam As String
        Dim bolMO As Boolean = False
        If Microsoft.VisualBasic.Right(tmpSTDAnsFilePath.Trim, 1) = "\" Then tmpSTDAnsFilePath = tmpSTDAnsFilePath.Trim.Substring(0, tmpSTDAnsFilePath.Trim.Length - 1)
        Dim stmp1() As String = tmpSTDAnsFilePath.Split("\")
        ' The last folder name must have at least two characters; a name starting with MO selects
        ' the MO naming rules below.
        If stmp1(stmp1.Length - 1).Substring(0, 2) = "MO" Then bolMO = True

        ' Path.GetDirectoryName of the folder plus a backslash is the folder itself. The first
        ' .ans file GetFiles returns from it or its subfolders gives the two-letter prefix, so
        ' EX105.ans gives EX.
        Dim subNo As String = Path.GetFileName(System.IO.Directory.GetFiles(Path.GetDirectoryName(tmpSTDAnsFilePath & "\"), "*.ans", SearchOption.AllDirectories).FirstOrDefault).Substring(0, 2).ToUpper
        Select Case intFileType
            Case 1
                If stcExamLibScore.SubjectName.StartsWith("EXCEL") Then
                    strExam = ".xls_"
                ElseIf stcExamLibScore.SubjectName.StartsWith("WORD") Then
                    strExam = ".doc_"
                ElseIf stcExamLibScore.SubjectName.StartsWith("POWERPOINT") Then
                    strExam = ".ppt_"
                End If
                ' For MO the prefix, not the subject name, decides the extension.
                If bolMO Then
                    Select Case subNo.ToUpper
                        Case "EX" : strExam = ".xls_"
                        Case "WP" : strExam = ".doc_"
                        Case "PP" : strExam = ".ppt_"
                    End Select
                End If

            Case 2
                strExam = ".ans"
        End Select
        If bolMO Then
            ' For MO type N the name is the prefix plus the exam number, so folder D:\std\MO05
            ' with prefix EX and exam number 05 gives D:\std\MO05\EX05.ans for type 2.
            If stcExamLibScore.ExamType = "N" Then strFileName = String.Format("{0}\{1}{2}{3}", tmpSTDAnsFilePath, subNo, stcExamLibScore.ExamLibNo, strExam)
            If stcExamLibScore.ExamType = "Y" Then
                ' For MO type Y the name takes characters 2 to 4 of the first .ans name, so
                ' EX105.ans gives 105 and the path ...\EX105.ans.
                Dim intType As String = Path.GetFileName(System.IO.Directory.GetFiles(Path.GetDirectoryName(String.Format("{0}\", tmpSTDAnsFilePath)), "*.ans", SearchOption.AllDirectories).FirstOrDefault).Substring(2, 3)
                strFileName = String.Format("{0}\{1}{2}{3}", tmpSTDAnsFilePath, subNo, intType, strExam)
            End If
        Else
            ' For other folders the name is the first two and last two characters of the folder
            ' name around an A, so D:\std\WP03 gives D:\std\WP03\WPA03.doc_ or WPA03.ans.
            strFileName = tmpSTDAnsFilePath & "\" & Left(stmp1(UBound(stmp1)), 2) & "A" & Right(stmp1(UBound(stmp1)), 2) & strExam
        End If

        Return strFileName
    End Function

    ''' <summary>
    ''' Rescales the earned score to the exam's points and rounds half away from zero, so 25 of 40
    ''' configured with 20 exam points gives 12.5, rounded to 13. A zero configured score makes the
    ''' quotient infinite or NaN, CInt then throws, and the caught error leaves 0 as the result.
    ''' </summary>
    Private Function GetExamScore(ByVal tmpScoreconfiguration As Single, tmpRealScore As Single, tmpScoreconfigurationForExam As Single) As Single
        Dim tmpExamScore As Single
        Try
            tmpExamScore = CInt(Math.Round(tmpScoreconfigurationForExam * (tmpRealScore / tmpScoreconfiguration), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception
        End Try
        Return tmpExamScore
    End Function

    ''' <summary>
    ''' Type Y appends to T3OAScore.Log in the program folder, and type N writes Score.txt in the
    ''' student folder, appending for MO and overwriting otherwise. For MO parts the header is
    ''' written only before part 1 and the summary only after the part whose index equals the .ans
    ''' count, so one run forms one block.
    ''' </summary>
    Private Sub WriteScoreLog(ByRef tmpARGs As ExamLibINFO)
        Dim tw As StreamWriter = Nothing
        Dim tmpArray1() As String = stcExamLibScore.Stu_ANSFile.Split("\")
        Dim strSubjectNo As String = tmpArray1(tmpArray1.Length - 2).Substring(0, 2)

        Select Case tmpARGs.ExamType
            Case "Y"
                If strSubjectNo = "MO" Then
                    tw = New StreamWriter(Application.StartupPath & "\" & "T3OAScore.Log", True, System.Text.Encoding.Default)
                    If tmpARGs.SubExamLibNo = 1 Then
                        tw.WriteLine("本次評分題號：Microsoft Office " & OfficeVerion & " 第 " & tmpARGs.ExamLibNo & "  題組")
                        tw.WriteLine("評分日期:" & System.DateTime.Now)
                    End If
                    ' Line breaks in the scorer's text are removed so that each MO part takes a
                    ' single line.
                    tmpARGs.outputStr = tmpARGs.outputStr.Replace(vbCrLf, "")
                    tw.WriteLine(tmpARGs.outputStr)
                    If strSubjectNo = "MO" Then
                        ' The count comes from the same folder as Main's loop bound, so it matches
                        ' only on the last part, and ExamScore is recomputed there from the
                        ' complete totals.
                        If tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                            tmpARGs.ExamScore = GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam)
                            tw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.TotalScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore)
                            tw.WriteLine("")
                        End If
                    Else
                        tw.WriteLine("本題原始配分:" & tmpARGs.Scoreconfiguration & "，實得總分為" & tmpARGs.RealScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore)
                        tw.WriteLine("")
                    End If
                    tw.Close()
                End If
                ' A non-MO type Y run writes a full header, body and summary block every time.
                If strSubjectNo <> "MO" Then
                    tw = New StreamWriter(Application.StartupPath & "\" & "T3OAScore.Log", True, System.Text.Encoding.Default)
                    tw.WriteLine("本次評分題號：" & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題")
                    tw.WriteLine("評分日期:" & System.DateTime.Now)
                    tw.WriteLine(tmpARGs.outputStr)
                    tw.WriteLine("本題原始配分:" & tmpARGs.Scoreconfiguration & "，實得總分為" & tmpARGs.RealScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore)
                    tw.WriteLine("")
                    tw.Close()
                End If

            Case "N"
                If strSubjectNo = "MO" Then
                    tw = New StreamWriter(tmpARGs.Stu_ANSFile & "\" & "Score.txt", True, System.Text.Encoding.Default)
                    If tmpARGs.SubExamLibNo = 1 Then
                        tw.WriteLine("本次評分題號：Microsoft Office " & OfficeVerion & " 第 " & tmpARGs.ExamLibNo & "  題")
                        tw.WriteLine("評分日期:" & System.DateTime.Now)
                    End If
                    tmpARGs.outputStr = tmpARGs.outputStr.Replace(vbCrLf, "")
                    tw.WriteLine(tmpARGs.outputStr)
                    If tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                        tw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.TotalScore)
                    End If
                    tw.Close()
                Else
                    ' Passing False overwrites the file, so Score.txt holds only the latest non-MO
                    ' result.
                    tw = New StreamWriter(tmpARGs.Stu_ANSFile & "\" & "Score.txt", False, System.Text.Encoding.Default)
                    tw.WriteLine("本次評分題號：" & tmpARGs.SubjectName & " 第 " & tmpARGs.ExamLibNo & "  題")
                    tw.WriteLine("評分日期:" & System.DateTime.Now)
                    tw.WriteLine(tmpARGs.outputStr)
                    ' For a single part the module totals equal that part's configured and earned
                    ' scores.
                    tw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.RealScore)
                    tw.WriteLine("")
                    tw.Close()
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Appends to tmpDebug.Log in the program folder, creating it when absent, using the system's
    ''' default encoding.
    ''' </summary>
    Private Sub myWriteLog(ByVal sContent As String)
        IO.File.AppendAllText(Path.Combine(Application.StartupPath, "tmpDebug.Log"), sContent & Environment.NewLine, System.Text.Encoding.Default)
    End Sub

    Private Sub WriteErrorLog(ByVal tmpEX As Exception, ByVal logString As String)
        '將例外狀況資訊設定到記事本檔
        Dim st As New System.Text.StringBuilder()
        ' Collects the context string, message, source, type and stack trace into one block and
        ' appends it through myWriteLog.
        st.AppendLine("[ERROR]")
        st.AppendLine("系統訊息:" & logString)
        st.AppendLine("錯誤訊息:" & tmpEX.Message.ToString)
        st.AppendLine("錯誤物件:" & tmpEX.Source.ToString)
        st.AppendLine("錯誤類型:" & tmpEX.GetType.ToString)
        st.AppendLine("進階錯誤訊息:")
        st.AppendLine(tmpEX.StackTrace.ToString)
        st.AppendLine("")
        myWriteLog(st.ToString)
        st.Clear()
    End Sub


    ''' <summary>
    ''' Writes one row per run: type Y goes to OAANS in Temp\ans.mdb with the rescaled score, and
    ''' type N goes to STD_Score in TQCscore.mdb with configured and earned scores. For MO subjects
    ''' only the last part writes, and type N then uses the totals summed in stcExamLibScore.
    ''' </summary>
    Private Sub SaveScore(ByVal tmpARGs As ExamLibINFO)
        Dim strCN1 As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\Temp\ans.mdb;Persist Security Info=False;Jet OLEDB:Database Password=<ANS_DB_PASSWORD>"
        Dim strCN2 As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\TQCscore.mdb;Persist Security Info=False;Jet OLEDB:Database Password=<SCORE_DB_PASSWORD>"
        If tmpARGs.IsMO Then
            If tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                Select Case tmpARGs.ExamType
                    Case "Y"
                        ' Values bind to the ? placeholders by position, so their order must
                        ' follow the column list.
                        RunSQLCommand("Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values(?,?,?,?,?,'Y')", strCN1, tmpARGs.ExamPlaceNo, tmpARGs.ExamNo, tmpARGs.PersonalID, tmpARGs.ExamLibNo, Val(tmpARGs.ExamScore))
                    Case "N"
                        ' The subject stored for MO is the suite name rather than a single
                        ' application.
                        tmpARGs.SubjectName = "Microsoft Office " & OfficeVerion
                        RunSQLCommand("Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values(?,?,?,?,?,?,?,Now())", strCN2, tmpARGs.SubjectName, tmpARGs.ExamLibNo, tmpARGs.PersonalID, tmpARGs.NameChi, stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, tmpARGs.ClassName)
                End Select
            End If
        Else
            Select Case tmpARGs.ExamType
                Case "Y"
                    RunSQLCommand("Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values(?,?,?,?,?,'Y')", strCN1, tmpARGs.ExamPlaceNo, tmpARGs.ExamNo, tmpARGs.PersonalID, tmpARGs.ExamLibNo, Val(tmpARGs.ExamScore))
                Case "N"
                    RunSQLCommand("Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values(?,?,?,?,?,?,?,Now())", strCN2, tmpARGs.SubjectName, tmpARGs.ExamLibNo, tmpARGs.PersonalID, tmpARGs.NameChi, tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ClassName)
            End Select


        End If
    End Sub


    ''' <summary>
    ''' Opens a new connection for each call, adds each value as an unnamed positional parameter
    ''' with an empty string in place of Nothing, and runs the statement; the Using block closes the
    ''' connection even when it throws.
    ''' </summary>
    Private Function RunSQLCommand(ByVal tmpSQL As String, ByVal tmpCN As String, ByVal ParamArray tmpValues() As Object)
        Using cn As New OleDbConnection(tmpCN)
            cn.Open()

            Dim cmd As New OleDbCommand(tmpSQL, cn)
            For Each tmpValue In tmpValues
                cmd.Parameters.AddWithValue("?", If(tmpValue, ""))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Deletes files with three given extensions from the standard folder and three others from the
    ''' student folder, top level only. A file that cannot be deleted is logged and skipped.
    ''' </summary>
    Private Sub KillFile(ByVal tmpaANSPath As String, ByVal tmpsANSPath As String)
        Dim TmpfileInfo As IO.FileInfo
        For Each tmpItem In IO.Directory.GetFiles(tmpaANSPath)
            TmpfileInfo = New IO.FileInfo(tmpItem)
            If TmpfileInfo.Extension = ".xxxx" Or TmpfileInfo.Extension = ".thmx" Or TmpfileInfo.Extension = ".potx" Then
                Try
                    IO.File.Delete(tmpItem)
                Catch ex As Exception
                    WriteErrorLog(ex, String.Format("KillFile({0})", tmpaANSPath))
                End Try
            End If
        Next

        For Each tmpItem In IO.Directory.GetFiles(tmpsANSPath)
            TmpfileInfo = New IO.FileInfo(tmpItem)
            If TmpfileInfo.Extension = ".abcd" Or TmpfileInfo.Extension = ".abce" Or TmpfileInfo.Extension = ".abcf" Then
                Try
                    IO.File.Delete(tmpItem)
                Catch ex As Exception
                    WriteErrorLog(ex, String.Format("KillFile({0})", tmpsANSPath))
                End Try
            End If
        Next
    End Sub


    ''' <summary>
    ''' Counts .ans files in the folder of the given path and all its subfolders. Main uses the
    ''' count as the number of MO parts, and the log and save steps compare SubExamLibNo with it to
    ''' find the last part.
    ''' </summary>
    Private Function GetANSFileCount(ByVal tmpPath As String)
        Dim ANSFileCount As Integer = Directory.GetFiles(Path.GetDirectoryName(tmpPath), "*.ans", SearchOption.AllDirectories).Count
        Return ANSFileCount
    End Function

    ''' <summary>
    ''' Builds a part's path from the folder and extension of tmpPath plus PreSubjectNo, the part
    ''' index, and characters 3 and 4 of the first .ans file name. For example, prefix EX, index 2
    ''' and EX105.ans give folder\EX205 plus the extension. Both exam types use the same rule, and
    ''' any other type yields Nothing.
    ''' </summary>
    Private Function GetReGroupFileName(ByVal tmpPath As String, ByVal index As Integer)
        Dim pathName As String = Path.GetDirectoryName(tmpPath)
        Dim fileName As String = String.Format("{0}{1}{2}", Path.GetFileName(tmpPath).Substring(0, 2), index, Path.GetFileName(tmpPath).Substring(3, 2))
        Dim extFileName As String = Path.GetExtension(tmpPath)
        Dim resFileName As String
        If stcExamLibScore.ExamType = "N" Then
            Dim fName As String = Path.GetFileName(System.IO.Directory.GetFiles(Path.GetDirectoryName(tmpPath), "*.ans", SearchOption.AllDirectories).FirstOrDefault).Substring(3, 2)
            resFileName = String.Format("{0}\{1}{2}{3}{4}", pathName, stcExamLibScore.PreSubjectNo, index.ToString.Trim, fName, extFileName)
        End If
        If stcExamLibScore.ExamType = "Y" Then
            Dim fName As String = Path.GetFileName(System.IO.Directory.GetFiles(Path.GetDirectoryName(tmpPath), "*.ans", SearchOption.AllDirectories).FirstOrDefault).Substring(3, 2)
            resFileName = String.Format("{0}\{1}{2}{3}{4}", pathName, stcExamLibScore.PreSubjectNo, index.ToString.Trim, fName, extFileName)
        End If
        Return resFileName
    End Function

    ''' <summary>
    ''' Returns the first two characters of the first .ans file found under the path's folder, with
    ''' case kept as found.
    ''' </summary>
    Private Function GetPreSubjectNo(ByVal tmpPath As String)
        Dim SubjectNo As String = Path.GetFileName(System.IO.Directory.GetFiles(Path.GetDirectoryName(tmpPath), "*.ans", SearchOption.AllDirectories).FirstOrDefault).Substring(0, 2)
        Return SubjectNo
    End Function

    ''' <summary>
    ''' Decides from stcExamLibScore.Stu_ANSFile, not from its argument. With the trailing
    ''' backslash, the second-to-last split segment is the last folder, so C:\stu\MO01\ gives MO01
    ''' and the result is True.
    ''' </summary>
    Private Function GetIsMOSubject(ByVal path As String)
        Dim ISMO As Boolean = False
        Dim tmpArray1() As String = stcExamLibScore.Stu_ANSFile.Split("\")
        If tmpArray1(tmpArray1.Length - 2).Substring(0, 2).ToUpper = "MO" Then ISMO = True
        Return ISMO
    End Function


End Module
