' Scores one exam or practice answer for a single Office subject when started with a "|"-separated
' command line, and opens Form2 when started with none. Main parses the command into the
' module-level ExamLibINFO. It then runs ScoreControl once, or once per .ans file for MO sets,
' renaming the answer files before each pass. ScoreControl runs a fixed chain: end leftover Office
' processes, check the key and encoded answer files and build the file lists, call the subject's
' BrameTo scorer, append a text log, and store a database row (for MO sets only on the last pass).
' The progress window pg, the files array and the running point sums in stcExamLibScore are shared
' by these steps, so the order matters. Two XOR routines encode and decode files byte by byte.
Imports System.IO
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Drawing.Printing

Imports System.Math

'=================2016_rsa專案=======================
Imports LANNOVEX_rsa.anw
'=================2016_rsa專案=======================
Imports BrameTo.CSFEXCEL2016
Imports BrameTo.CSFWORD2016
Imports BrameTo.CSFPPT2016
Imports BrameTo.CSFACCESS2016

Module Module1
#Region "宣告結構變數"
    ''' <summary>
    ''' 宣告評分參數變數
    ''' </summary>
    ''' <remarks></remarks>
    Structure ExamLibINFO
#Region "評分共用參數"
        ''' <summary>
        ''' 身分證號
        ''' </summary>
        ''' <remarks></remarks>
        Dim PersonalID As String

        ''' <summary>
        ''' 中文姓名
        ''' </summary>
        ''' <remarks></remarks>
        Dim NameChi As String 'NameChi

        ''' <summary>
        ''' 評分類型(Y 檢定(依題號)；N 訓練(依題庫)；S 訓練(依題組))
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamType As String

        ''' <summary>
        ''' 學科名稱                                                                                   
        ''' </summary>
        ''' <remarks></remarks>
        Dim SubjectName As String

        ''' <summary>
        ''' 班別代碼
        ''' </summary>
        ''' <remarks></remarks>
        Dim ClassNo As String

        ''' <summary>
        ''' 班別名稱
        ''' </summary>
        ''' <remarks></remarks>
        Dim ClassName As String
#End Region


#Region "訓練專用參數"
        ''' <summary>
        ''' 題庫編號
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamLibNo As String 'ExamLibNo

        ''' <summary>
        ''' 題庫名稱
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamLibName As String 'ExamLibName
        ''' <summary>
        ''' 標準答案檔名
        ''' </summary>
        ''' <remarks></remarks>
        Dim Std_ANSFile1 As String

        ''' <summary>
        ''' Full path of the .ans key file for the question. Std_ANSFile1 is the encoded standard
        ''' answer file in the same folder, and Main renames both on every MO pass.
        ''' </summary>
        Dim Std_ANSFile2 As String
        ''' <summary>
        ''' 學生答案檔路徑
        ''' </summary>
        ''' <remarks></remarks>
        Dim Stu_ANSFile As String 'Stu_ANSFile

        ''' <summary>
        ''' Comma-separated answer file names with their real extensions (such as .xlsx or .docx).
        ''' DeCodeANSFile fills it, and GetScore hands it to the scorer as the student-side file
        ''' list.
        ''' </summary>
        Dim strFile As String
        ''' <summary>
        ''' The same list as strFile with the last letter of each Office extension turned into "_"
        ''' (xlsx becomes xls_). These are the encoded standard answer files that must exist in the
        ''' folder of Std_ANSFile1.
        ''' </summary>
        Dim _strFile As String
        '20161025
        ''' <summary>
        ''' 是否取代標準答案檔內容
        ''' </summary>
        ''' <remarks>可調整標準答案僅保留在標準答案檔的[3] END標記句之後的內容</remarks>
        Dim ISReplaceANSContent As Boolean

        ''' <summary>
        ''' 考場編號
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamPlaceNo As String

        ''' <summary>
        ''' 考號
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamNo As String

        ''' <summary>
        ''' 原始配分
        ''' </summary>
        ''' <remarks></remarks>
        Dim Scoreconfiguration As Single

        ''' <summary>
        ''' 考試配分總分
        ''' </summary>
        ''' <remarks></remarks>
        Dim ScoreconfigurationForExam As Single

        ''' <summary>
        ''' 實得總分
        ''' </summary>
        ''' <remarks></remarks>
        Dim RealScore As Integer

        ''' <summary>
        ''' 考試分數
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExamScore As Integer

        ''' <summary>
        ''' 總得分
        ''' </summary>
        ''' <remarks></remarks>
        Dim TotalScore As Integer

        ''' <summary>
        ''' 寫入資料庫紀錄
        ''' </summary>
        ''' <remarks></remarks>
        Dim outputStr As String

        '20170428 新增 MO 印表機參數
        ''' <summary>
        ''' 是否MO評分標記
        ''' </summary>
        ''' <remarks></remarks>
        Dim IsMO As Boolean

        ''' <summary>
        ''' MO 學科編號
        ''' </summary>
        ''' <remarks></remarks>
        Dim PreSubjectNo As String

        ''' <summary>
        ''' MO 題組題號
        ''' </summary>
        ''' <remarks></remarks>
        Dim SubExamLibNo As Integer

#End Region

    End Structure

#End Region

    ''' <summary>
    ''' Progress window shared by DeCodeANSFile and GetScore. DeCodeANSFile creates and shows a new
    ''' one for each pass, and GetScore passes its table and bar to the scorer and then disposes it.
    ''' </summary>
    Private pg As progress 'Microsoft.Office.Interop.Word.Application
    Dim strNum As String
    ''' <summary>
    ''' Raw command line captured when the module starts. An empty value makes Main open Form2
    ''' instead of scoring, and the same text is copied into the error log.
    ''' </summary>
    Dim strCommand As String = Command()
    Dim strScoreFile As String
    Dim strAnsFile As String
    Dim strAnsFile1 As String
    Dim bolEX2013 As Boolean
    Dim bolWD2013 As Boolean
    Dim bolPPT2013 As Boolean
    Dim bolACCESS2013 As Boolean

    ''' <summary>
    ''' Encoded answer file names from the latest DeCodeANSFile call, split from _strFile; the
    ''' existence check walks this array.
    ''' </summary>
    Dim files As String() = Nothing
    Dim stuans As String = ""

    ''' <summary>
    ''' Row index returned by pg.set_data when a log row is added, so a later set_data call with
    ''' that index updates the same row's status.
    ''' </summary>
    Dim id As Integer = -1
    ''' <summary>
    ''' Parameters of the current run, filled by GetExamLibINFO. Several functions read this field
    ''' directly instead of their argument. GetScore adds each pass's configured and earned points
    ''' into it, so MO passes share their running totals here.
    ''' </summary>
    Private stcExamLibScore As ExamLibINFO '宣告評分參數變數 

#Region "主程式"
    ''' <summary>
    ''' ScoreControl receives a copy of stcExamLibScore on each pass. Only writes made straight to
    ''' the module field, such as the point sums and the renamed files, carry over to the next pass.
    ''' Parsing errors and errors while setting up the MO loop land in the catch below.
    ''' </summary>
    Sub Main()
        ' Started with no arguments, the program opens its scoring and encoding window.
        If strCommand = "" Then
            Application.Run(New Form2)
            Exit Sub
        End If
        ' The wait cursor stays until GetScore resets it after a successful pass.
        Cursor.Current = Cursors.WaitCursor
        Try
            '==============測試用程式================
            WriteDebugLog(strCommand)
            '==============測試用程式================
            '--------------------------------------
            GetExamLibINFO(strCommand, stcExamLibScore) '取得評分參數資料
            '--------------------------------------
            Dim tmpSTDANSfolder As String = System.IO.Path.GetDirectoryName(stcExamLibScore.Std_ANSFile2)
            '組合標準答案檔的檔名格式
            '--------------------------------------
            If stcExamLibScore.IsMO Then
                '是否為 MO 學科評分; 是 ，需要依題庫內的標準答案數量進行評分迴圈處理
                For index As Integer = 1 To GetANSFileCount(stcExamLibScore.Std_ANSFile2)
                    '=================組合新的號碼================
                    '建立新的標準答案檔名
                    stcExamLibScore.SubExamLibNo = index
                    '=================組合新的號碼================
                    stcExamLibScore.Std_ANSFile1 = GetReGroupFileName(stcExamLibScore.Std_ANSFile1, index)
                    ' Std_ANSFile2 is renamed the same way as Std_ANSFile1. GetReGroupFileName
                    ' keeps only the folder and extension of the name it is given, so feeding back
                    ' the previous pass's name works. Example: PreSubjectNo "EX", index 2 and a
                    ' first .ans file EX105.ans give EX205.ans. The loop bound is counted once,
                    ' when the loop starts.
                    stcExamLibScore.Std_ANSFile2 = GetReGroupFileName(stcExamLibScore.Std_ANSFile2, index)
                    '開始進行評分作業
                    ScoreControl(stcExamLibScore)
                Next
            Else
                '開始進行評分作業
                ScoreControl(stcExamLibScore)
            End If
            '--------------------------------------
        Catch e As Exception
            '--------------------------------------
            '錯誤處理
            WriteErrorLog(stcExamLibScore, strCommand, e)
            '--------------------------------------
        End Try
    End Sub
#End Region


#Region "評分控管程式"
    '進行程式控管
    Public Sub ScoreControl(ByVal tmpArgs As ExamLibINFO)
        ' tmpArgs is a copy, but each step after the process kill receives it by reference. That
        ' is how the ExamScore and outputStr set by GetScore reach WriteScoreLog and SaveScore in
        ' the same pass. Any failure skips the remaining steps and is logged here without reaching
        ' Main, so later MO passes still run.
        Try

            '--------------------------------------
            KillOfficeProcess(tmpArgs)
            '--------------------------------------
            DeCodeANSFile(tmpArgs)
            '評分
            '--------------------------------------
            GetScore(tmpArgs)
            '寫入評分記錄檔案
            '--------------------------------------
            WriteScoreLog(tmpArgs)
            '将評分數據存入資料库
            '--------------------------------------
            SaveScore(tmpArgs)
            Return
            '--------------------------------------
        Catch e As Exception
            '--------------------------------------
            '錯誤處理
            WriteErrorLog(tmpArgs, strCommand, e)
            '--------------------------------------
        End Try
    End Sub
#End Region

#Region "加密檔案的方法"
    ''' <summary>
    ''' Writes an XOR-encoded copy of each chosen file to TargetFolder. With allFile False only
    ''' SrcFolder + Sourcefile is encoded; otherwise every file in SrcFolder matching
    ''' FilnamePrefix*.Extension is. Output layout: first byte XOR key, then the key byte itself,
    ''' then every remaining byte XOR key. Example: key 5 and input bytes 16, 32 give 21, 5, 37.
    ''' DeCoderFiles reverses exactly this layout.
    ''' </summary>
    Public Sub EnCoderFiles(FilnamePrefix As String, Extension As String, SrcFolder As String, Sourcefile As String, TargetFolder As String, allFile As Boolean)

        '加密檔案的方法
        Dim tmpByte, tmpByte2 As Byte, tmpInt As Integer
        Dim encodefiles As String() = Nothing
        If Not allFile Then
            ' New String(1) holds two slots. Only the first is set, so the Nothing in the second
            ' ends the loop below after one file.
            encodefiles = New String(1) {}
            encodefiles(0) = SrcFolder + Sourcefile
        Else
            encodefiles = System.IO.Directory.GetFiles(SrcFolder, FilnamePrefix + "*." + Extension)
        End If

        Dim FC As Integer = 0
        For FC = 0 To encodefiles.Length - 1
            If encodefiles(FC) Is Nothing Then Exit For

            ' The generator is seeded with the current second and a key from 3 to 253 is drawn for
            ' each file. Rnd is below 1, so 250 * Rnd + 3 stays under 253 before CByte rounds.
            Randomize(Second(Now))
            tmpByte = CByte(Rnd() * 250 + 3)

            ' Name relative to SrcFolder: with SrcFolder "C:\in\" and the file "C:\in\a.xlsx",
            ' tmp_FileName is "a.xlsx".
            Dim tmp_FileName As String = encodefiles(FC).Replace(SrcFolder, "")

            ' The last character of the extension becomes "_", so "xlsx" gives "xls_" and "docx"
            ' gives "doc_".
            Dim newExt As String = Extension.Substring(0, Extension.Length - 1) + "_"

            Dim encodefile As String = TargetFolder + tmp_FileName.Replace("." + Extension, "." + newExt)

            ' An existing target is removed first because FileMode.CreateNew below throws when the
            ' file is already there.
            If System.IO.File.Exists(encodefile) Then System.IO.File.Delete(encodefile)

            Dim filestream As System.IO.FileStream = New System.IO.FileStream(encodefiles(FC), IO.FileMode.Open, IO.FileAccess.Read)

            Dim reader As System.IO.BinaryReader = New System.IO.BinaryReader(filestream)

            Dim tmpfilestream As System.IO.FileStream = New System.IO.FileStream(encodefile, IO.FileMode.CreateNew)

            Dim writer As System.IO.BinaryWriter = New System.IO.BinaryWriter(tmpfilestream)

            reader.BaseStream.Position = 0

            tmpInt = 0



            Try
                While True

                    ' Output position 1 holds the plain key and consumes no input, so input byte 1
                    ' goes to output position 2.
                    If tmpInt = 1 Then

                        writer.Write(tmpByte)

                    Else
                        'Byte相互串連
                        tmpByte2 = CByte(reader.ReadByte() Xor tmpByte)

                        writer.Write(tmpByte2)

                    End If

                    tmpInt = tmpInt + 1

                End While

            Catch ex As EndOfStreamException
                ' ReadByte throws EndOfStreamException at the end of input, which is the loop's
                ' normal exit; the finally block closes both streams before the next file. An
                ' empty source gives an empty target because the very first read already ends the
                ' loop.
                Continue For

            Finally
                reader.Close()
                writer.Close()

            End Try

        Next

        ' Shown once after all files have been processed.
        MessageBox.Show("OK")



    End Sub
#End Region


#Region "解密檔案的方法"
    ''' <summary>
    ''' Restores files made by EnCoderFiles. Byte 0 is the first data byte XOR key, byte 1 is the
    ''' key, and every later byte is XORed with that key. Example: bytes 21, 5, 37 decode to 16, 32.
    ''' The target is opened with CreateNew, so an existing output file raises an IOException that
    ''' this method does not catch.
    ''' </summary>
    Public Sub DeCoderFiles(FilnamePrefix As String, eExtension As String, dExtension As String, SrcFolder As String, Sourcefile As String, TargetFolder As String, allFile As Boolean)

        Dim tmpByte, tmpByte2 As Byte
        '解密檔案的方法
        Dim encodefiles As String() = Nothing
        If Not allFile Then
            encodefiles = New String(1) {}
            encodefiles(0) = SrcFolder + Sourcefile
        Else
            encodefiles = System.IO.Directory.GetFiles(SrcFolder, FilnamePrefix + "*." + eExtension)
        End If

        Dim FC As Integer = 0
        For FC = 0 To encodefiles.Length - 1
            If encodefiles(FC) Is Nothing Then Exit For

            Dim tmp_FileName As String = encodefiles(FC).Replace(SrcFolder, "")
            ' Only the extension changes: "a.xls_" with eExtension "xls_" and dExtension "xlsx"
            ' becomes "a.xlsx" under TargetFolder.
            Dim tmp_encodeFile As String = TargetFolder + tmp_FileName.Replace("." + eExtension, "." + dExtension)

            Dim filestream As System.IO.FileStream = New System.IO.FileStream(encodefiles(FC), IO.FileMode.Open, IO.FileAccess.Read)

            Dim reader As System.IO.BinaryReader = New System.IO.BinaryReader(filestream)

            Dim writer As System.IO.BinaryWriter = Nothing

            Try
                Dim tmpfilestream As System.IO.FileStream = New System.IO.FileStream(tmp_encodeFile, IO.FileMode.CreateNew)

                writer = New System.IO.BinaryWriter(tmpfilestream)

                reader.BaseStream.Position = 0

                '取得第一個byte(隨機產生的前一次密碼RND)
                Dim tmpFirstbyte As Byte = reader.ReadByte()

                '聲明用來相互破解的byte
                tmpByte2 = reader.ReadByte()

                '再將第一byte寫入)
                writer.Write(CByte(tmpFirstbyte Xor tmpByte2))

                While True
                    'Byte相互串連
                    tmpByte = CByte(reader.ReadByte() Xor tmpByte2)

                    '寫入檔案
                    writer.Write(tmpByte)

                End While

            Catch ex As EndOfStreamException
                ' End of input is the normal exit. A source shorter than two bytes ends before
                ' anything is written, which leaves an empty target.
                Continue For

            Finally

                '關閉Stream
                reader.Close()
                ' writer stays Nothing when creating the target failed, so it is closed only when
                ' it exists.
                If writer IsNot Nothing Then writer.Close()


            End Try

        Next
        MessageBox.Show("OK")
    End Sub
#End Region

#Region "解析答案檔案"
    ''' <summary>
    ''' 解密答案檔
    ''' </summary>
    ''' <param name="tmpARGs"></param>
    ''' <remarks></remarks>
    Private Sub DeCodeANSFile(ByRef tmpARGs As ExamLibINFO)
        ' Builds the file lists for one pass and checks that the key file and every encoded answer
        ' file exist. Results go into tmpARGs.strFile and tmpARGs._strFile and into the
        ' module-level files array, which GetScore and the check below depend on.
        pg = New progress  '建立一个进度条对象
        ' MO runs show the question name in the label. Other runs show SubjectName, with ExamLibNo
        ' for practice (N) and without it for exams (Y). Any other ExamType leaves the label
        ' untouched.
        If tmpARGs.IsMO = True Then
            Select Case tmpARGs.ExamType
                Case "N"
                    pg.lab.Text = "目前正在評 Microsoft Office 2016 第 " + tmpARGs.ExamLibName
                Case "Y"
                    pg.lab.Text = "目前正在評 Microsoft Office 2016"
            End Select
        End If
        If tmpARGs.IsMO = False Then
            Select Case tmpARGs.ExamType
                Case "N"
                    pg.lab.Text = "目前正在評 " + tmpARGs.SubjectName + " 第 " + tmpARGs.ExamLibNo + "  題"
                Case "Y"
                    pg.lab.Text = "目前正在評 " + tmpARGs.SubjectName
            End Select
        End If

        Try
            ' Rows left from an earlier pass are cleared; a failure here is ignored so the window
            ' still opens.
            pg.dt.Clear() '清空原log信息
        Catch ex As Exception

        End Try

        pg.Show() '顯示进度条

        '========================================================
        id = pg.set_data("檢查核分檔是否存在", "開始檢查", 0, True) '添加 log 信息
        ' A missing .ans file ends this step with an exception, so ScoreControl skips GetScore.
        If Not File.Exists(tmpARGs.Std_ANSFile2) Then
            ' The row added above is updated through id and the window is closed before the
            ' exception ends this step.
            pg.set_data("檢查核分檔是否存在", "核分檔不存在", id, False) '修改 log 信息
            pg.Dispose()
            Throw New FileNotFoundException("核分檔不存在", tmpARGs.Std_ANSFile2)
        Else
            pg.set_data("檢查核分檔是否存在", "完成", id, False) '修改 log 信息
        End If
        '========================================================
        Dim _Encodefile As New LANNOVEX_rsa.anw
        Dim strFiles() As String

        ' For practice (N) the list comes from the key file. For other types it is the single name
        ' of Std_ANSFile1 with its real extension restored: "EXA01.xls_" gives strFile
        ' "EXA01.xlsx" and _strFile "EXA01.xls_".
        Select Case tmpARGs.SubjectName.ToUpper
            Case "EXCEL 2016", "EXCEL2016"
                _Encodefile.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"
                        _Encodefile.SrcFile = tmpARGs.Std_ANSFile2 '進行標準答案解密
                        tmpARGs.strFile = _Encodefile.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        ' This reads the module-level stcExamLibScore, which Main has set to the
                        ' same Std_ANSFile1 as the copy passed in, including the name renamed for
                        ' the current MO pass.
                        strFiles = stcExamLibScore.Std_ANSFile1.Replace("xls_", "xlsx").Split("\")
                        tmpARGs.strFile = strFiles(strFiles.Length - 1) '完成檔案
                        tmpARGs._strFile = tmpARGs.strFile.Replace("xlsx", "xls_")
                        files = tmpARGs._strFile.Split(",") '未產生檔案
                End Select
            Case "WORD 2016", "WORD2016"
                _Encodefile.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"
                        _Encodefile.SrcFile = tmpARGs.Std_ANSFile2 '進行標準答案解密
                        tmpARGs.strFile = _Encodefile.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                        files = tmpARGs._strFile.Split(",")
                    Case Else
                        '處理 doc_ 與 docx 檔案的分隔 
                        If (_Encodefile.files.Split(",")).Length = 1 Then
                            strFiles = stcExamLibScore.Std_ANSFile1.Replace("doc_", "docx").Split("\")
                            tmpARGs.strFile = strFiles(strFiles.Length - 1)  '完成檔案
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")  '未產生檔案
                        Else
                            tmpARGs.strFile = _Encodefile.files
                            tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                            files = tmpARGs._strFile.Split(",")
                            ' MO lists are used as given. For other runs, each name that starts
                            ' with "WP" and has digits at positions 3 and 4 gets those digits
                            ' replaced by ExamLibNo padded to two characters; "WPA01.docx" with
                            ' ExamLibNo "7" becomes "WPA07.docx". Each name needs at least five
                            ' characters for these Substring calls.
                            If tmpARGs.IsMO = True Then
                            Else
                                tmpARGs.strFile = ""
                                For index As Integer = 0 To files.Length - 1
                                    If (files(index).Substring(0, 2).ToUpper = "WP" And IsNumeric(files(index).Substring(3, 2))) Then
                                        files(index) = files(index).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & files(index).Substring(5, files(index).Length - 5)
                                        tmpARGs.strFile = tmpARGs.strFile & files(index) & ","
                                    Else
                                        tmpARGs.strFile = tmpARGs.strFile & files(index) & ","
                                    End If
                                Next
                                ' The trailing comma is cut, any doc_ left in the list becomes
                                ' docx, and _strFile is derived back from it so both lists keep
                                ' the same order.
                                tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1).Replace("doc_", "docx")
                                tmpARGs._strFile = tmpARGs.strFile.Replace("docx", "doc_")
                                files = tmpARGs._strFile.Split(",")
                            End If

                        End If
                End Select
            Case "POWERPOINT 2016", "POWERPOINT2016"
                '2016-10-24 修正讀取標準答案檔案清單的問題
                _Encodefile.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"

                        _Encodefile.SrcFile = tmpARGs.Std_ANSFile2 '進行標準答案解密
                        tmpARGs.strFile = _Encodefile.files
                        ' _strFile starts as a copy and each replacement builds on it, so a list
                        ' mixing .pptx, .potx and .thmx names gets all three encoded. IndexOf > 0
                        ' needs the extension text to appear after the first character.
                        tmpARGs._strFile = tmpARGs.strFile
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
                        '判斷答案檔案數量與 Office 版本應有的數量差異
                        If (_Encodefile.files.Split(",")).Length = 1 Then
                            '處理 ppt_、pot_ 與 thm_ 的檔案分隔
                            If stcExamLibScore.Std_ANSFile1.IndexOf("ppt_") > 0 Then
                                strFiles = stcExamLibScore.Std_ANSFile1.Replace("ppt_", "pptx").Split("\")
                            End If
                            If stcExamLibScore.Std_ANSFile1.IndexOf("pot_") > 0 Then
                                strFiles = stcExamLibScore.Std_ANSFile1.Replace("pot_", "potx").Split("\")
                            End If
                            If stcExamLibScore.Std_ANSFile1.IndexOf("thm_") > 0 Then
                                strFiles = stcExamLibScore.Std_ANSFile1.Replace("thm_", "thmx").Split("\")
                            End If
                            ' Only one file is named here, so its own extension decides _strFile;
                            ' each check below starts again from strFile.
                            tmpARGs.strFile = strFiles(strFiles.Length - 1)  '完成檔案
                            If tmpARGs.strFile.IndexOf("pptx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("pptx", "ppt_")
                            End If
                            If tmpARGs.strFile.IndexOf("potx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("potx", "pot_")
                            End If
                            If tmpARGs.strFile.IndexOf("thmx") > 0 Then
                                tmpARGs._strFile = tmpARGs.strFile.Replace("thmx", "thm_")
                            End If
                            files = tmpARGs._strFile.Split(",")  '未產生檔案
                        Else
                            '先將相關問題處理完成
                            strFiles = _Encodefile.files.Split(",")
                            tmpARGs.strFile = ""
                            tmpARGs._strFile = ""
                            ' Each name goes into strFile, with "PP" names renumbered to ExamLibNo
                            ' as in the Word branch. A name goes into _strFile only when it
                            ' carries .pptx, .potx or .thmx, encoded as ppt_, pot_ or thm_. A name
                            ' with any other extension therefore appears in strFile but not in
                            ' _strFile.
                            For index As Integer = 0 To strFiles.Length - 1
                                If (strFiles(index).Substring(0, 2).ToUpper = "PP" And IsNumeric(strFiles(index).Substring(3, 2))) Then
                                    strFiles(index) = strFiles(index).Substring(0, 3) & Right("00" & Trim(tmpARGs.ExamLibNo), 2) & strFiles(index).Substring(5, strFiles(index).Length - 5)
                                    tmpARGs.strFile = tmpARGs.strFile & strFiles(index) & ","
                                Else
                                    tmpARGs.strFile = tmpARGs.strFile & strFiles(index) & ","
                                End If
                                If strFiles(index).IndexOf("pptx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & strFiles(index).Replace("pptx", "ppt_") & ","
                                End If
                                If strFiles(index).IndexOf("potx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & strFiles(index).Replace("potx", "pot_") & ","
                                End If
                                If strFiles(index).IndexOf("thmx") > 0 Then
                                    tmpARGs._strFile = tmpARGs._strFile & strFiles(index).Replace("thmx", "thm_") & ","
                                End If
                            Next
                            ' Both lists end with a comma from the loop; the comma is removed
                            ' before files is split from _strFile.
                            tmpARGs.strFile = tmpARGs.strFile.Substring(0, tmpARGs.strFile.Length - 1)
                            tmpARGs._strFile = tmpARGs._strFile.Substring(0, tmpARGs._strFile.Length - 1)
                            files = tmpARGs._strFile.Split(",")
                        End If
                End Select
            Case "ACCESS 2016", "ACCESS2016"
                _Encodefile.SrcFile = tmpARGs.Std_ANSFile2
                Select Case tmpARGs.ExamType
                    Case "N"
                        _Encodefile.SrcFile = tmpARGs.Std_ANSFile2 '進行標準答案解密
                        tmpARGs.strFile = _Encodefile.files
                        tmpARGs._strFile = tmpARGs.strFile.Replace("accdb", "accd_")
                        files = tmpARGs._strFile.Split(",")

                    Case Else
                        ' Access uses the accd_ and accdb pair; otherwise this branch matches the
                        ' Excel branch.
                        strFiles = stcExamLibScore.Std_ANSFile1.Replace("accd_", "accdb").Split("\")
                        tmpARGs.strFile = strFiles(strFiles.Length - 1)  '完成檔案
                        tmpARGs._strFile = tmpARGs.strFile.Replace("accdb", "accd_")
                        files = tmpARGs._strFile.Split(",")
                End Select
        End Select
        ' Every encoded name must exist beside Std_ANSFile1. The first missing one ends the step
        ' with an exception.
        For intFile As Integer = 0 To files.Length - 1
            ' The folder of Std_ANSFile1 is the place where every name in files is looked up.
            Dim fInfo As System.IO.FileInfo = New System.IO.FileInfo(tmpARGs.Std_ANSFile1)
            Dim ltdir As String = fInfo.Directory.FullName
            '========================================================
            id = pg.set_data("檢查標準答案檔是否存在", "開始檢查", 0, True) '添加 log 信息
            If Not File.Exists(ltdir + "\" + files(intFile)) Then
                pg.set_data("檢查核分檔是否存在", "標準答案檔不存在", id, False) '修改 log 信息
                pg.Dispose()
                Throw New FileNotFoundException("標準答案檔不存在", ltdir + "\" + files(intFile))
            End If
        Next
        pg.set_data("檢查核分檔是否存在", "完成", id, False) '修改 log 信息
    End Sub

#End Region

#Region "開始評分作業"
    ''' <summary>
    ''' 開始評分工作
    ''' </summary>
    ''' <param name="tmpARGs"></param>
    ''' <remarks></remarks>
    Private Sub GetScore(ByRef tmpARGs As ExamLibINFO)
        ' Runs the BrameTo scorer that matches the subject on the lists built by DeCodeANSFile.
        ' Each branch passes the student folder, the answer folder of Std_ANSFile1, strFile as
        ' student files, _strFile as encoded answer files, the key file and the progress window's
        ' table and bar. Results are stored in tmpARGs for this pass and summed in
        ' stcExamLibScore.
        Dim tmp_root As String = "" '相关文件路径
        tmp_root = Application.StartupPath '设置相关文件路径
        Try
            pg.root = tmp_root
            ' Stu_ANSFile ends with "\", so the last element of the split is empty and Length - 2
            ' picks the last folder name. Its first two letters tell whether this is an MO run.
            Dim tmpArray1 As String() = stcExamLibScore.Stu_ANSFile.Split("\")
            '以 Excel 為例，Stu_ANSFile 的路徑內容為 "D:\TEMP\110111_1111_Stu\EX2016\" 所以最後的屬性內容為 EX2016
            '以配分文字檔來進行檔案的檢查
            Dim strtype As String = tmpArray1(tmpArray1.Length - 2).Substring(0, 2) '取得學科類別
            Select Case tmpARGs.SubjectName.ToUpper '比對檔案與題庫型態是否相同，避免檔案混用
                Case "EXCEL 2016", "EXCEL2016"
                    Dim CSFEXCEL2016_Score As New BrameTo.CSFEXCEL2016
                    With CSFEXCEL2016_Score
                        .AppPath = Application.StartupPath + "\"
                        ' Because Stu_ANSFile ends with a backslash, FileInfo's Directory is the
                        ' named folder itself.
                        .sXlsxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                        .aXlsxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                        .sXlsxFile = tmpARGs.strFile
                        .aXlsxFile = tmpARGs._strFile
                        .ansFile = tmpARGs.Std_ANSFile2
                        .msg_dt = pg.dt
                        .examin_number = tmpARGs.ExamLibNo
                        .progress = pg.pg

                        ' If the scorer fails, it is closed and its generated files are removed
                        ' before the error goes on to the outer catch.
                        Try
                            .execScore()
                        Catch
                            .Close()
                            KillFile(.aXlsxPath, .sXlsxPath)
                            Throw
                        End Try
                        ' tmpARGs keeps this pass's points, while stcExamLibScore adds them to
                        ' running sums; a non-MO run has one pass, so both hold the same values.
                        ' Example: MO passes worth 40 and 60 with 30 and 50 earned leave
                        ' Scoreconfiguration 100 and TotalScore 80.
                        tmpARGs.outputStr = .outputStr '寫入資料庫之記錄
                        tmpARGs.Scoreconfiguration = .eScore '該題的配分
                        tmpARGs.RealScore = .Score '實得分數
                        stcExamLibScore.Scoreconfiguration = stcExamLibScore.Scoreconfiguration + .eScore
                        stcExamLibScore.TotalScore = stcExamLibScore.TotalScore + .Score
                        stcExamLibScore.RealScore = .Score
                        ' The bar is filled to its maximum, then the bar, the window and the
                        ' scorer are released and the scorer's leftover files are deleted.
                        .progress.Value = pg.pg.Maximum
                        .progress.Dispose()
                        pg.Dispose()
                        .Close()
                        KillFile(.aXlsxPath, .sXlsxPath)

                    End With
                ' Same steps as the Excel branch, with the Word scorer and its docx paths.
                Case "WORD 2016", "WORD2016"
                    Dim CSFWORD2016_Score As New BrameTo.CSFWORD2016
                    With CSFWORD2016_Score
                        .AppPath = Application.StartupPath + "\"
                        .sDocxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                        .aDocxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                        .sDocxFile = tmpARGs.strFile
                        .aDocxFile = tmpARGs._strFile
                        .ansFile = tmpARGs.Std_ANSFile2
                        .msg_dt = pg.dt
                        .examin_number = tmpARGs.ExamLibNo
                        .progress = pg.pg
                        Try
                            .execScore()
                        Catch
                            .Close()
                            KillFile(.aDocxPath, .sDocxPath)
                            Throw
                        End Try
                        tmpARGs.outputStr = .outputStr '寫入資料庫之記錄
                        tmpARGs.Scoreconfiguration = .eScore '該題的配分
                        tmpARGs.RealScore = .Score '實得分數
                        stcExamLibScore.Scoreconfiguration = stcExamLibScore.Scoreconfiguration + .eScore
                        stcExamLibScore.TotalScore = stcExamLibScore.TotalScore + .Score
                        stcExamLibScore.RealScore = .Score
                        .progress.Value = pg.pg.Maximum
                        .progress.Dispose()
                        pg.Dispose()
                        .Close()
                        KillFile(.aDocxPath, .sDocxPath)
                    End With
                Case "POWERPOINT 2016", "POWERPOINT2016"
                    Dim CSFPPT2016_Score As New BrameTo.CSFPPT2016
                    With CSFPPT2016_Score
                        .AppPath = Application.StartupPath + "\"
                        .sPptxPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                        .aPptxPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                        .sPptxFile = tmpARGs.strFile
                        .aPptxFile = tmpARGs._strFile
                        .ansFile = tmpARGs.Std_ANSFile2
                        ' Only the PowerPoint scorer receives ISReplaceANSContent, which
                        ' GetExamLibINFO sets True for exams (Y) and False for practice (N).
                        .ISReplaceANSContent = tmpARGs.ISReplaceANSContent
                        .msg_dt = pg.dt
                        .examin_number = tmpARGs.ExamLibNo
                        .progress = pg.pg
                        Try
                            .execScore()
                        Catch
                            .Close()
                            KillFile(.aPptxPath, .sPptxPath)
                            Throw
                        End Try
                        tmpARGs.outputStr = .outputStr '寫入資料庫之記錄
                        tmpARGs.Scoreconfiguration = .eScore '該題的配分
                        tmpARGs.RealScore = .Score '實得分數
                        stcExamLibScore.Scoreconfiguration = stcExamLibScore.Scoreconfiguration + .eScore
                        stcExamLibScore.TotalScore = stcExamLibScore.TotalScore + .Score
                        stcExamLibScore.RealScore = .Score
                        .progress.Value = pg.pg.Maximum
                        .progress.Dispose()
                        pg.Dispose()
                        .Close()
                        KillFile(.aPptxPath, .sPptxPath)
                    End With
                ' Same steps as the Excel branch, with the Access scorer.
                Case "ACCESS 2016", "ACCESS2016"
                    Dim CSFACCESS2016_Score As New BrameTo.CSFACCESS2016
                    With CSFACCESS2016_Score
                        .AppPath = Application.StartupPath + "\"
                        .sAcdbPath = New System.IO.FileInfo(tmpARGs.Stu_ANSFile).Directory.FullName
                        .aAcdbPath = New System.IO.FileInfo(tmpARGs.Std_ANSFile1).Directory.FullName
                        .sAcdbFile = tmpARGs.strFile
                        .aAcdbFile = tmpARGs._strFile
                        .ansFile = tmpARGs.Std_ANSFile2
                        .msg_dt = pg.dt
                        .examin_number = tmpARGs.ExamLibNo
                        .progress = pg.pg
                        Try
                            .execScore()
                        Catch
                            .Close()
                            KillFile(.aAcdbPath, .sAcdbPath)
                            Throw
                        End Try
                        tmpARGs.outputStr = .outputStr '寫入資料庫之記錄
                        tmpARGs.Scoreconfiguration = .eScore '該題的配分
                        tmpARGs.RealScore = .Score '實得分數
                        stcExamLibScore.Scoreconfiguration = stcExamLibScore.Scoreconfiguration + .eScore
                        stcExamLibScore.TotalScore = stcExamLibScore.TotalScore + .Score
                        stcExamLibScore.RealScore = .Score
                        .progress.Value = pg.pg.Maximum
                        .progress.Dispose()
                        pg.Dispose()
                        .Close()
                        KillFile(.aAcdbPath, .sAcdbPath)
                    End With
            End Select

            '計算考試分數
            If tmpARGs.ExamType = "N" And strtype = "MO" Then
                tmpARGs.ExamScore = CInt(GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam))
            End If
            If tmpARGs.ExamType = "Y" Then
                If strtype = "MO" Then
                    tmpARGs.ExamScore = CInt(GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam))
                Else
                    tmpARGs.ExamScore = CInt(GetExamScore(tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ScoreconfigurationForExam))
                End If
            End If
            pg.lab.Text &= "，評分完成"
            ' The wait cursor set in Main is reset only when scoring succeeds.
            Cursor.Current = Cursors.Default
            Return
        Catch ex As Exception
            ' The error is shown, then rethrown, so ScoreControl logs it and skips the score log
            ' and the save for this pass.
            pg.Dispose()
            MessageBox.Show(ex.Message)
            Throw
        End Try



    End Sub

#End Region

#Region "取得標準答案檔案名稱"
    ''' <summary>
    ''' 取得標準答案檔案名稱
    ''' </summary>
    ''' <param name="tmpSTDAnsFilePath">題庫檔路徑</param>
    ''' <param name="intFileType">傳入檔案類型 1 = 標準答案檔 ;2 = 核分檔</param>
    ''' <returns>標準答案檔案名稱</returns>
    ''' <remarks></remarks>
    Private Function GetSTDAnsFileName(ByVal tmpSTDAnsFilePath As String, ByVal intFileType As Integer) As String
        '取得標準答案檔案名稱
        Dim strSTDAnsFileName, strExt, strLibPostion As String
        ' Builds the path of the encoded standard answer file (intFileType 1) or the .ans key file
        ' (2) inside the question folder. A folder whose last name starts with "MO" is an MO set.
        ' The function reads SubjectName, ExamType and ExamLibNo from stcExamLibScore, so those
        ' must be set before it is called.
        Dim isMO As Boolean = False

        ' The trailing backslash is removed so the last element of the split is the folder's own
        ' name.
        If Right(tmpSTDAnsFilePath.Trim, 1) = "\" Then
            tmpSTDAnsFilePath = tmpSTDAnsFilePath.Trim.Substring(0, tmpSTDAnsFilePath.Trim.Length - 1)
        End If

        Dim tmpArray1 As String() = tmpSTDAnsFilePath.Split("\")
        '初步判斷是否為 MO 題型
        If tmpArray1(tmpArray1.Length - 1).Substring(0, 2) = "MO" Then
            isMO = True
        End If
        '2016/06/20 修改學科名稱判斷方式
        strLibPostion = IO.Path.GetFileName(IO.Directory.GetFiles(IO.Path.GetDirectoryName(tmpSTDAnsFilePath + "\"), "*.ans", IO.SearchOption.AllDirectories).FirstOrDefault).Substring(0, 2).ToUpper
        Select Case intFileType
            Case 1
                '取得標準答案檔案名稱
                Select Case stcExamLibScore.SubjectName.ToUpper
                    Case "EXCEL 2016", "EXCEL2016"
                        strExt = ".xls_"
                    Case "WORD 2016", "WORD2016"
                        strExt = ".doc_"
                    Case "POWERPOINT 2016", "POWERPOINT2016"
                        strExt = ".ppt_"
                    Case "ACCESS 2016", "ACCESS2016"
                        strExt = ".accd_"
                End Select
                ' For MO sets the extension follows the .ans prefix (EX, WP, PP or AC) instead of
                ' the subject name.
                If isMO Then
                    Select Case strLibPostion.ToUpper
                        Case "EX"
                            strExt = ".xls_"
                        Case "WP"
                            strExt = ".doc_"
                        Case "PP"
                            strExt = ".ppt_"
                        Case "AC"
                            strExt = ".accd_"
                    End Select
                End If
            Case 2
                strExt = ".ans"
        End Select

        If isMO Then
            Select Case stcExamLibScore.ExamType
                Case "N"
                    ' MO practice uses prefix + ExamLibNo + extension. MO exams use prefix +
                    ' characters 2 to 4 of the first .ans name: with C:\Q\MO1 holding EX105.ans,
                    ' type 2 gives C:\Q\MO1\EX105.ans.
                    strSTDAnsFileName = String.Format("{0}\{1}{2}{3}", tmpSTDAnsFilePath, strLibPostion, stcExamLibScore.ExamLibNo, strExt)
                Case "Y"
                    Dim tmpFiles As String = IO.Path.GetFileName(IO.Directory.GetFiles(IO.Path.GetDirectoryName(String.Format("{0}\", tmpSTDAnsFilePath)), "*.ans", IO.SearchOption.AllDirectories).FirstOrDefault).Substring(2, 3)
                    strSTDAnsFileName = String.Format("{0}\{1}{2}{3}", tmpSTDAnsFilePath, strLibPostion, tmpFiles, strExt)
            End Select
        End If
        If Not isMO Then
            ' Non-MO names are the folder name's first two characters, "A", then its last two
            ' characters: folder C:\Q\XY12 gives C:\Q\XY12\XYA12.ans for type 2.
            strSTDAnsFileName = tmpSTDAnsFilePath & "\" & Left(tmpArray1(UBound(tmpArray1, 1)), 2) & "A" & Right(tmpArray1(UBound(tmpArray1, 1)), 2) & strExt
        End If

        Return strSTDAnsFileName
    End Function

#End Region

#Region "取得評分所需參數"

    ''' <summary>
    ''' 設定評分時所需要的各項參數
    ''' </summary>
    ''' <param name="tmpCommand">字串</param>
    ''' <remarks></remarks>
    Private Sub GetExamLibINFO(ByVal tmpCommand As String, ByRef stcExamLibScore As ExamLibINFO)
        '取得評分命令列之內容
        Dim tmpArray1 As String() = tmpCommand.Split("|")

        ' Command fields: 0 type, 1 personal ID, 2 name, 3 subject, 4 class number, 5 question
        ' number for exams, 6 question folder, 7 student answer folder, 8 question name (for exams
        ' also the exam point total), 9 class name (for exams also the exam place number), 10 exam
        ' number. Every run needs ten fields and an exam needs eleven.
        stcExamLibScore.PersonalID = tmpArray1(1).ToString '身分證號
        stcExamLibScore.NameChi = tmpArray1(2).ToString '中文姓名
        stcExamLibScore.ExamType = tmpArray1(0).ToString.ToUpper
        stcExamLibScore.SubjectName = tmpArray1(3).ToString.ToUpper '學科類別
        stcExamLibScore.ClassNo = tmpArray1(4).ToString
        stcExamLibScore.ClassName = tmpArray1(9).ToString
        stcExamLibScore.ExamLibName = tmpArray1(8).ToString

        Select Case stcExamLibScore.ExamType
            Case "Y"
                stcExamLibScore.ExamLibNo = tmpArray1(5).ToString
                stcExamLibScore.ISReplaceANSContent = True
            Case "N"
                ' Practice runs take the question number from the first space-separated word of
                ' the question name, so "07 Charts" gives "07".
                Dim strArray1() As String = stcExamLibScore.ExamLibName.Split(" ") '考試檔案名稱
                stcExamLibScore.ExamLibNo = strArray1(0).ToString '考試檔案編號
                stcExamLibScore.ISReplaceANSContent = False
        End Select
        ' Main passes the module-level stcExamLibScore here by reference, so GetSTDAnsFileName
        ' already sees the SubjectName, ExamType and ExamLibNo set above. These calls must stay
        ' after those assignments.
        stcExamLibScore.Std_ANSFile1 = GetSTDAnsFileName(tmpArray1(6).ToString, 1) '標準答案檔路徑
        stcExamLibScore.Std_ANSFile2 = GetSTDAnsFileName(tmpArray1(6).ToString, 2)

        ' A missing trailing backslash is added; GetScore, WriteScoreLog and GetIsMOSubject rely
        ' on it to find the last folder at Length - 2.
        If Right(tmpArray1(7).Trim, 1) = "\" Then
            stcExamLibScore.Stu_ANSFile = tmpArray1(7).ToString '學生端答案檔路徑
        Else
            stcExamLibScore.Stu_ANSFile = tmpArray1(7).ToString + "\" '學生端答案檔路徑
        End If

        '2017-04-28 增加 取得 MO 題組印表功能
        stcExamLibScore.IsMO = GetIsMOSubject(stcExamLibScore.Std_ANSFile1)
        stcExamLibScore.PreSubjectNo = GetPreSubjectNo(stcExamLibScore.Std_ANSFile1)
        '2017-04-28 增加 取得 MO 題組印表功能

        Select Case stcExamLibScore.SubjectName.ToUpper
            Case "EXCEL 2016", "EXCEL2016"
                stcExamLibScore.SubjectName = "EXCEL 2016"
            Case "WORD 2016", "WORD2016"
                stcExamLibScore.SubjectName = "WORD 2016"
            Case "POWERPOINT 2016", "POWERPOINT2016"
                stcExamLibScore.SubjectName = "POWERPOINT 2016"
            Case "ACCESS 2016", "ACCESS2016"
                stcExamLibScore.SubjectName = "ACCESS 2016"
        End Select

        If stcExamLibScore.ExamType.ToUpper = "Y" Then
            stcExamLibScore.ExamPlaceNo = tmpArray1(9).ToString
            stcExamLibScore.ExamNo = tmpArray1(10).ToString
            ' The exam point total arrives as text and is converted to Single; practice runs leave
            ' it at 0.
            stcExamLibScore.ScoreconfigurationForExam = tmpArray1(8).ToString
        End If

    End Sub

#End Region

#Region "將分數存入核分記錄檔中"
    ''' <summary>
    ''' 計算考試分數
    ''' </summary>
    ''' <param name="tmpScoreconfiguration">原始配分</param>
    ''' <param name="tmpRealScore">實得總分</param>
    ''' <param name="tmpScoreconfigurationForExam">考試配分總分</param>
    ''' <remarks></remarks>
    Private Function GetExamScore(ByVal tmpScoreconfiguration As Single, ByVal tmpRealScore As Single, ByVal tmpScoreconfigurationForExam As Single) As Single
        ' Returns round(exam total × earned ÷ configured) with halves rounded away from zero, so
        ' 10 × 1 ÷ 4 = 2.5 gives 3. With zero configured points the division gives infinity or
        ' NaN, CInt throws, and the catch returns the default 0.
        Try
            GetExamScore = CInt(Math.Round(tmpScoreconfigurationForExam * (tmpRealScore / tmpScoreconfiguration), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' 寫入評分記錄檔(起始時的記錄動作)
    ''' </summary>
    ''' <param name="tmpARGs"></param>
    ''' <remarks></remarks>
    Private Sub WriteScoreLog(ByRef tmpARGs As ExamLibINFO)
        ' Appends the pass's scoring text to a log: exams (Y) to T3OAScore.Log in the program
        ' folder, practice runs (N) to Score.txt in the student folder. MO passes write the header
        ' only on pass 1 and the totals only on the last pass, when SubExamLibNo equals the .ans
        ' count. A non-MO practice run overwrites Score.txt, every other case appends, and other
        ' types write nothing.
        Dim sw As System.IO.StreamWriter = Nothing

        Dim tmpArray1() As String = stcExamLibScore.Stu_ANSFile.Split("\")

        Dim strType As String = tmpArray1(tmpArray1.Length - 2).Substring(0, 2) '取得學科類別

        Try
        Select Case tmpARGs.ExamType
            Case "Y"
                If strType = "MO" Then
                    sw = New System.IO.StreamWriter(Application.StartupPath + "\T3OAScore.Log", True, System.Text.Encoding.Default)
                    If tmpARGs.SubExamLibNo = 1 Then
                        sw.WriteLine("本次評分題號：Microsoft Office 2016 第 " + tmpARGs.ExamLibNo + "  題組")
                        sw.WriteLine("評分日期:" & DateTime.Now)
                    End If
                    ' Line breaks are stripped so each MO pass adds one line.
                    tmpARGs.outputStr = tmpARGs.outputStr.Replace(vbCrLf, "")
                    sw.WriteLine(tmpARGs.outputStr)
                    If strType = "MO" AndAlso tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                        ' ExamScore is computed again from the summed points so the last MO pass
                        ' logs the final scaled score.
                        tmpARGs.ExamScore = CInt(GetExamScore(stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, stcExamLibScore.ScoreconfigurationForExam))

                        sw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.TotalScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore) '寫入原始配分與實得總分
                        sw.WriteLine("")
                    End If
                Else
                    sw = New System.IO.StreamWriter(Application.StartupPath + "\T3OAScore.Log", True, System.Text.Encoding.Default)
                    sw.WriteLine("本次評分題號：" + tmpARGs.SubjectName + " 第 " + tmpARGs.ExamLibNo + "  題") '考題名稱(最重要的資料)
                    sw.WriteLine("評分日期:" & DateTime.Now)
                    sw.WriteLine(tmpARGs.outputStr)
                    sw.WriteLine("本題原始配分:" & tmpARGs.Scoreconfiguration & "，實得總分為" & tmpARGs.RealScore & "，經配分調整後實得總分為" & tmpARGs.ExamScore) '寫入原始配分與實得總分
                    sw.WriteLine("")
                End If
                sw.Close()
            Case "N"
                If strType = "MO" Then
                    sw = New System.IO.StreamWriter(tmpARGs.Stu_ANSFile & "\Score.txt", True, System.Text.Encoding.Default)
                    If tmpARGs.SubExamLibNo = 1 Then
                        sw.WriteLine("本次評分題號：Microsoft Office 2016 第 " + tmpARGs.ExamLibNo + "  題")
                        sw.WriteLine("評分日期:" & DateTime.Now)
                    End If
                    tmpARGs.outputStr = tmpARGs.outputStr.Replace(vbCrLf, "")
                    sw.WriteLine(tmpARGs.outputStr)
                    If tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                        sw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.TotalScore) '寫入原始配分與實得總分
                    End If
                Else
                    sw = New System.IO.StreamWriter(tmpARGs.Stu_ANSFile & "\Score.txt", False, System.Text.Encoding.Default)
                    sw.WriteLine("本次評分題號：" + tmpARGs.SubjectName + " 第 " + tmpARGs.ExamLibNo + "  題") '考題名稱(最重要的資料)
                    sw.WriteLine("評分日期:" & DateTime.Now)
                    sw.WriteLine(tmpARGs.outputStr)
                    sw.WriteLine("本題原始配分:" & stcExamLibScore.Scoreconfiguration & "，實得總分為" & stcExamLibScore.RealScore) '寫入原始配分與實得總分
                    sw.WriteLine("")
                End If
                sw.Close()
        End Select
        Finally
            ' The finally block closes the writer when a write fails; after a normal close, the
            ' second Close has no effect.
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub
#End Region

#Region "錯誤處理"
    ''' <summary>
    ''' 錯誤警訊處理
    ''' </summary>
    ''' <param name="tmpARGs"></param>
    ''' <param name="tmpCommand"></param>
    ''' <param name="tmpEX"></param>
    ''' <remarks></remarks>
    Private Sub WriteErrorLog(ByRef tmpARGs As ExamLibINFO, ByVal tmpCommand As String, ByVal tmpEX As Exception)
        ' Appends an error block to a dated log in the program folder, named with the exam number
        ' for exams (Y) and by date only for practice (N). When ExamType is neither, for example
        ' because parsing failed before it was set, no file name is chosen and nothing is written.
        Dim strLogFile As String

        Dim sw As IO.StreamWriter = Nothing
        Select Case tmpARGs.ExamType
            Case "Y"
                strLogFile = System.DateTime.Now.ToString("yyyyMMdd") & "_" & tmpARGs.ExamNo & ".log"
            Case "N"
                strLogFile = System.DateTime.Now.ToString("yyyyMMdd") & ".log"
        End Select

        '如果Java程式已有傳入參數才進行寫入作業
        If strLogFile <> Nothing Then
            sw = New System.IO.StreamWriter(Application.StartupPath + "\" + strLogFile, True, System.Text.Encoding.Default)

            sw.WriteLine("本次評分題號：" + tmpARGs.SubjectName + " 第 " + tmpARGs.ExamLibNo + "  題") '考題名稱(最重要的資料)
            sw.WriteLine("評分日期:" & System.DateTime.Now.ToString("yyyy/MM/dd"))  '日期
            sw.WriteLine("錯誤訊息:" & tmpEX.Message.ToString) '錯誤訊息
            sw.WriteLine("錯誤物件:" & tmpEX.Source.ToString) '錯誤物件
            sw.WriteLine("錯誤類型:" & tmpEX.GetType.ToString) '錯誤類型
            sw.WriteLine("參考資料:" & tmpCommand.ToString) '參考資料
            sw.WriteLine("進階錯誤訊息:")
            sw.WriteLine(tmpEX.StackTrace.ToString)
            sw.WriteLine("")
            sw.Close()
        End If

    End Sub

#End Region

#Region "SaveScore(將分數存入資料庫中)"
    ''' <summary>
    ''' 將分數存入資料庫中
    ''' </summary>
    ''' <param name="tmpARGs"></param>
    ''' <remarks></remarks>
    Private Sub SaveScore(ByVal tmpARGs As ExamLibINFO)

        ' Each scored question gets one row: exams (Y) go to table OAANS in Temp\ans.mdb with
        ' status 'Y', practice runs (N) go to STD_Score in TQCscore.mdb stamped with the current
        ' time. MO runs write only on the last pass.
        Dim strTqcANScn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Application.StartupPath + "\Temp\ans.mdb;Persist Security Info=False;Jet OLEDB:Database Password=ANS_DB_PASSWORD"
        Dim strTqcScn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Application.StartupPath + "\TQCscore.mdb;Persist Security Info=False;Jet OLEDB:Database Password=SCORE_DB_PASSWORD"

        If tmpARGs.IsMO = True Then
            If tmpARGs.SubExamLibNo = GetANSFileCount(tmpARGs.Std_ANSFile2) Then
                Select Case tmpARGs.ExamType
                    Case "Y"

                        ' For MO exams the stored score is ExamScore, which GetScore computed from
                        ' the summed points on this last pass.
                        RunSQLCommand("Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values(?,?,?,?,?,'Y')", strTqcANScn, tmpARGs.ExamPlaceNo, tmpARGs.ExamNo, tmpARGs.PersonalID, tmpARGs.ExamLibNo, Val(tmpARGs.ExamScore))
                    Case "N"
                        tmpARGs.SubjectName = "Microsoft Office 2016"
                        ' MO practice rows record the configured and earned points summed over all
                        ' passes rather than this pass alone.
                        RunSQLCommand("Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values(?,?,?,?,?,?,?,Now())", strTqcScn, tmpARGs.SubjectName, tmpARGs.ExamLibNo, tmpARGs.PersonalID, tmpARGs.NameChi, stcExamLibScore.Scoreconfiguration, stcExamLibScore.TotalScore, tmpARGs.ClassName)
                End Select
            End If
        Else
            Select Case tmpARGs.ExamType
                Case "Y"
                    RunSQLCommand("Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values(?,?,?,?,?,'Y')", strTqcANScn, tmpARGs.ExamPlaceNo, tmpARGs.ExamNo, tmpARGs.PersonalID, tmpARGs.ExamLibNo, Val(tmpARGs.ExamScore))
                Case "N"
                    ' Non-MO practice rows record this pass's configured and earned points; no
                    ' scaled score is stored.
                    RunSQLCommand("Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values(?,?,?,?,?,?,?,Now())", strTqcScn, tmpARGs.SubjectName, tmpARGs.ExamLibNo, tmpARGs.PersonalID, tmpARGs.NameChi, tmpARGs.Scoreconfiguration, tmpARGs.RealScore, tmpARGs.ClassName)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' 執行 OleDB 相關的 SQL 語法
    ''' </summary>
    ''' <param name="tmpSQL"></param>
    ''' <param name="tmpCN">連線字串</param>
    ''' <param name="tmpParams">SQL 參數值(依 ? 的順序)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RunSQLCommand(ByVal tmpSQL As String, ByVal tmpCN As String, ByVal ParamArray tmpParams() As Object)
        ' Each call opens its own connection and binds the values by position, because OLE DB "?"
        ' markers are matched in order, not by name. A Nothing value is sent as an empty string.
        ' The connection closes when the Using block ends, and no value is returned.
        Using CN As OleDbConnection = New OleDbConnection(tmpCN)
            CN.Open()

            Dim cmd As OleDbCommand = New OleDbCommand(tmpSQL, CN)
            For Each tmpParam As Object In tmpParams
                cmd.Parameters.AddWithValue("?", If(tmpParam, ""))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Function

#End Region

#Region "殺Office相關程序"

    ''' <summary>
    ''' 若有殘留的 Office 程序一併殺掉
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub KillOfficeProcess(ByVal tmpARGs As ExamLibINFO)

        ' The process name follows the subject; for MO runs the prefix EX, WP or PP overrides it,
        ' and other prefixes keep the subject's choice. Every running process of that name is
        ' ended, and a kill that fails is appended to a dated _error.log without stopping the
        ' others.
        Dim arrProcess() As Process


        Select Case tmpARGs.SubjectName
            Case "EXCEL 2016", "EXCEL2016"
                arrProcess = Process.GetProcessesByName("EXCEL")
            Case "WORD 2016", "WORD2016"
                arrProcess = Process.GetProcessesByName("WINWORD")
            Case "POWERPOINT 2016", "POWERPOINT2016"
                arrProcess = Process.GetProcessesByName("POWERPNT")
            Case "ACCESS 2016", "ACCESS2016"
                arrProcess = Process.GetProcessesByName("MSACCESS")
        End Select

        If tmpARGs.IsMO = True Then
            Select Case tmpARGs.PreSubjectNo
                Case "EX"
                    arrProcess = Process.GetProcessesByName("EXCEL")
                Case "WP"
                    arrProcess = Process.GetProcessesByName("WINWORD")
                Case "PP"
                    arrProcess = Process.GetProcessesByName("POWERPNT")
            End Select
        End If

        If arrProcess.Length > 0 Then
            Dim arrpid(arrProcess.Length() - 1) As Integer
            For Each tmpProcess As Process In arrProcess
                Try
                    tmpProcess.Kill()
                Catch ex As Exception
                    System.IO.File.AppendAllText(System.IO.Path.Combine(Application.StartupPath, System.DateTime.Now.ToString("yyyyMMdd") & "_error.log"), System.DateTime.Now.ToString("HHmmss") & "- KillOfficeProcess[" & tmpARGs.SubjectName & "] : " & ex.Message & Environment.NewLine)
                End Try
            Next
        End If
    End Sub

#End Region

#Region "測試用輸出"
    Private Sub WriteDebugLog(ByVal tmpCommand As String)
        ' Overwrites tmpDebug.Log in the program folder with the raw command on every scored run.
        Dim sw As System.IO.StreamWriter = Nothing

        sw = New System.IO.StreamWriter(Application.StartupPath + "\tmpDebug.Log", False, System.Text.Encoding.Default)
        sw.WriteLine(tmpCommand)
        sw.WriteLine("")
        sw.Close()
    End Sub

#End Region

#Region "清理動態產生的暫存檔"
    ''' <summary>
    '''  清理動態產生的暫存檔
    ''' </summary>
    ''' <param name="tmpaANSPath"></param>
    ''' <param name="tmpsANSPath"></param>
    ''' <remarks></remarks>
    Private Sub KillFile(ByVal tmpaANSPath As String, ByVal tmpsANSPath As String)
        ' Deletes scorer leftovers: files ending .xxxx, .thmx or .potx in the answer folder, and
        ' .abcd, .abce or .abcf in the student folder. A failed delete is logged to the dated
        ' _error.log and the loop goes on.
        Dim tmpFile As System.IO.FileInfo
        For Each f As String In System.IO.Directory.GetFiles(tmpaANSPath)
            tmpFile = New System.IO.FileInfo(f)
            If tmpFile.Extension = ".xxxx" Or tmpFile.Extension = ".thmx" Or tmpFile.Extension = ".potx" Then
                Try
                    System.IO.File.Delete(f)
                Catch ex As Exception
                    System.IO.File.AppendAllText(System.IO.Path.Combine(Application.StartupPath, System.DateTime.Now.ToString("yyyyMMdd") & "_error.log"), System.DateTime.Now.ToString("HHmmss") & "-KillFile[" & tmpFile.FullName & "] : " & ex.Message)
                End Try
            End If
        Next

        For Each s As String In System.IO.Directory.GetFiles(tmpsANSPath)
            tmpFile = New System.IO.FileInfo(s)
            If tmpFile.Extension = ".abcd" Or tmpFile.Extension = ".abce" Or tmpFile.Extension = ".abcf" Then
                Try
                    System.IO.File.Delete(s)
                Catch ex As Exception
                    System.IO.File.AppendAllText(System.IO.Path.Combine(Application.StartupPath, System.DateTime.Now.ToString("yyyyMMdd") & "_error.log"), System.DateTime.Now.ToString("HHmmss") & "-KillFile[" & tmpFile.FullName & "] : " & ex.Message)
                End Try
            End If
        Next

    End Sub


#End Region

#Region "取得所有 ANS 檔案的數量"

    Private Function GetANSFileCount(ByVal path As String)
        ' Counts .ans files in the folder of path and all of its subfolders. Main uses the count
        ' as the number of MO passes, and the log and save steps treat SubExamLibNo equal to it as
        ' the last pass.
        Return IO.Directory.GetFiles(IO.Path.GetDirectoryName(path), "*.ans", IO.SearchOption.AllDirectories).Count
    End Function


#End Region

#Region "獲得組合後的檔案名稱"

    Private Function GetReGroupFileName(ByVal path As String, ByVal index As Integer)
        ' For MO runs, practice or exam alike, returns folder + PreSubjectNo + index + characters
        ' 3 and 4 of the first .ans name + the extension of path. For non-MO runs it returns
        ' Nothing; Main calls it only inside the MO loop.
        Dim tmp_path = IO.Path.GetDirectoryName(path)
        Dim tmp_filename = String.Format("{0}{1}{2}", IO.Path.GetFileName(path).Substring(0, 2), index, IO.Path.GetFileName(path).Substring(3, 2))
        Dim tmp_extension = IO.Path.GetExtension(path)
        If stcExamLibScore.IsMO And
            stcExamLibScore.ExamType = "N" Then
            Dim tmp_MOSubjectNo As String = IO.Path.GetFileName(IO.Directory.GetFiles(IO.Path.GetDirectoryName(path), "*.ans", IO.SearchOption.AllDirectories).FirstOrDefault).Substring(3, 2)
            Return String.Format("{0}\{1}{2}{3}{4}", tmp_path, stcExamLibScore.PreSubjectNo, index.ToString.Trim, tmp_MOSubjectNo, tmp_extension)
        End If
        If stcExamLibScore.IsMO And
           stcExamLibScore.ExamType = "Y" Then
            Dim tmp_MOSubjectNo As String = IO.Path.GetFileName(IO.Directory.GetFiles(IO.Path.GetDirectoryName(path), "*.ans", IO.SearchOption.AllDirectories).FirstOrDefault).Substring(3, 2)
            Return String.Format("{0}\{1}{2}{3}{4}", tmp_path, stcExamLibScore.PreSubjectNo, index.ToString.Trim, tmp_MOSubjectNo, tmp_extension)
        End If
    End Function


#End Region

#Region "獲得考試階段：線上與線下"
    Private Function GetExamType(ByVal path As String)
        ' Returns the first two letters of the next-to-last segment, which for a path ending in
        ' "\" is the last folder name.
        Dim tmp_examtype() As String = path.Split("\")
        Return tmp_examtype(tmp_examtype.Length - 2).Substring(0, 2)
    End Function
#End Region

#Region "獲得科目編號"
    Private Function GetPreSubjectNo(ByVal path As String)
        ' Two-letter prefix of the first .ans file found under the folder of path;
        ' KillOfficeProcess and GetReGroupFileName use it.
        Dim tmp_subjectno As String = IO.Path.GetFileName(IO.Directory.GetFiles(IO.Path.GetDirectoryName(path), "*.ans", IO.SearchOption.AllDirectories).FirstOrDefault).Substring(0, 2)
        Return tmp_subjectno
    End Function
#End Region

#Region "是否為 MO 題型"
    Private Function GetIsMOSubject(ByVal path As String)
        ' An MO run is recognized from the student folder: the last folder of Stu_ANSFile must
        ' start with "MO" in any letter case.
        Dim isMOSubject As Boolean = False
        Dim tmp_examtype() As String = stcExamLibScore.Stu_ANSFile.Split("\")
        If tmp_examtype(tmp_examtype.Length - 2).Substring(0, 2).ToUpper = "MO" Then
            isMOSubject = True
        End If
        Return isMOSubject
    End Function
#End Region

End Module
