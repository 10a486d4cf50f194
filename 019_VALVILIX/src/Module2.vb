''' <summary>
''' Command-line entry point for an automatic scorer of Office practical answers. MAIN splits a
''' '|'-delimited argument string and picks Word, Excel, PowerPoint or Access from the fourth field.
''' It then builds the key (.ans) and answer file names, kills any running copy of that Office
''' program and hands the paths to the matching scorer object. Each scorer's Score and eScore go
''' into a text report and into one of two Access databases through the Save functions. Those
''' functions split their own '|' string and bind the fields to '?' placeholders through
''' RunSQLCommand or ExecuteAdoCommand. MAIN sets the shared module fields (IsSingleScore,
''' CurrentUserID, CurrentUserName, AnsPath, the current question number) before any scoring or
''' saving reads them, and with no arguments it runs mainForm instead and ends.
''' </summary>
Module Module2
    Public log_DebugLog As String = "wolog.log"
    ''' <summary>
    ''' Holds the question label MAIN builds as checkNum, e.g. '1203 題' in N/CCU1 mode or 'WPA03' in
    ''' Y mode; it is set before the scorer objects are created.
    ''' </summary>
    Public 目前作答題號 As String = ""
    ''' <summary>
    ''' Taken from the second command-line field, s(1), and written as the ID column by both the
    ''' STD_Score and the OAANS save paths.
    ''' </summary>
    Public CurrentUserID As String
    Public CurrentUserName As String
    '2013/06/28 新增
    Public AppPath As String = Application.StartupPath & "\"
    ''' <summary>
    ''' Set by MAIN from the eighth field, s(7), the student answer folder, after a trailing
    ''' backslash has been added if it was missing.
    ''' </summary>
    Public AnsPath As String
    ''' <summary>
    ''' Folder under the system temp directory; after scoring, MAIN deletes any *.xxxx files found
    ''' here, whichever Office type was scored.
    ''' </summary>
    Public AnsFilePath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\_MEItemp"
    ''' <summary>
    ''' ACE OLE DB connection to Temp\ans.mdb under the startup folder, used by SaveT3score and
    ''' SaveT3score_20130918 for OAANS rows; the TQCscore.mdb string declared next serves the two
    ''' SaveTQC2007CAIscore functions.
    ''' </summary>
    Public strT3MDBCn As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AppPath & _
          "Temp\ans.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_ANS_DB_PASSWORD"
    '製作2007筆試題主資料庫
    Public str2007CaiMDBCn As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & AppPath & _
          "TQCscore.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_SCORE_DB_PASSWORD"
    ''' <summary>
    ''' Upper-cased first command-line field; MAIN accepts only Y, N or CCU1. N and CCU1 write
    ''' score.txt and save raw scores to TQCscore.mdb, while Y appends to T3Oascore.log and saves a
    ''' rescaled score to ans.mdb. SaveTQC2007CAIscore_20130918 also uses CCU1 to choose
    ''' STD_SCORE_Temp.
    ''' </summary>
    Public IsSingleScore As String
    Public saveMode As String
    Public strCommand As String
    ''' <summary>
    ''' Shared command object, replaced on every RunSQLCommand call; its connection is disposed when
    ''' that call's Using block ends.
    ''' </summary>
    Public cmd As OleDb.OleDbCommand
    ''' <summary>
    ''' Rescales a raw score WdScore out of WdEscore to a full mark of args, rounding half away from
    ''' zero. Example: 7 of 10 rescaled to 20 gives 14, and 7 of 10 rescaled to 15 gives 10.5, which
    ''' rounds to 11. A zero WdEscore makes the ratio infinite or NaN, so the conversion to Integer
    ''' throws and the function returns its default of 0.
    ''' </summary>
    Public Function GetScore(ByVal WdScore As Single, ByVal args As Single, ByVal WdEscore As Single) As Single
        Dim intScore As Integer
        Try
            ' Math.Round yields a Double; the implicit conversion into intScore is where a
            ' non-finite or out-of-range result throws.
            intScore = Math.Round(WdScore * (args / WdEscore), 0, MidpointRounding.AwayFromZero)
            GetScore = intScore
        Catch ex As Exception
            intScore = 0
        End Try
    End Function
    '###########################################################################
    '#   更新日期：2013/0401
    '#   函式名稱：SaveTQC2007CAIscore_20130918
    '#   傳入參數說明：strParm
    '# 　　　　　以“|”為分隔符號，依序是
    '# 　　　　　位置序列，檔案類型,准考證號,名字，配分
    '# 　　　　　na-0(准考證號原名),1-分數,2-批次代號
    '###########################################################################
    Public Function SaveTQC2007CAIscore_20130918(ByVal strParm As String) As Boolean
        ' Expects at least seven '|' fields in the order AP, FileNum, ID, StuName, SourceScore,
        ' FinalScore, Topic. With fewer fields, indexing s(6) throws, the empty Catch swallows it
        ' and the function returns False.
        Dim s() As String
        s = strParm.Split("|".ToCharArray)
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim strUpdateDate As String
        Try
            cn = New ADODB.Connection
            rs = New ADODB.Recordset '建立Recordset物件
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            '開啟資料庫
            cn.ConnectionString = str2007CaiMDBCn
            cn.Open()
            ' Now() converted to text in the current culture's date format; it fills the TestDay
            ' column.
            strUpdateDate = Now()
            ' CCU1 runs go to the STD_SCORE_Temp table and Y or N runs go to STD_Score; both
            ' inserts use the same eight columns.
            If IsSingleScore = "CCU1" Then
                sql = "Insert Into STD_SCORE_Temp(" & _
                           "AP," & _
                           "FileNum," & _
                           "ID," & _
                           "StuName," & _
                           "SourceScore," & _
                           "FinalScore," & _
                           "Topic," & _
                           "TestDay" & _
                           ") Values(?,?,?,?,?,?,?,?)"
            Else
                sql = "Insert Into STD_Score(" & _
                            "AP," & _
                            "FileNum," & _
                            "ID," & _
                            "StuName," & _
                            "SourceScore," & _
                            "FinalScore," & _
                            "Topic," & _
                            "TestDay" & _
                            ") Values(?,?,?,?,?,?,?,?)"
            End If
            ' Values bind by position to the eight '?' placeholders, so their order must match the
            ' column list above; the timestamp fills TestDay last.
            ExecuteAdoCommand(cn, sql, s(0), s(1), s(2), s(3), s(4), s(5), s(6), strUpdateDate)
            ' Set only after the insert returns; any exception skips this and leaves the default
            ' False.
            SaveTQC2007CAIscore_20130918 = True
        Catch ex As Exception
        Finally
            ' Each object is closed only if it is still open, so the connection is released on
            ' both the success and failure paths.
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
            cn = Nothing
        End Try
    End Function
    '###########################################################################
    '#   資料存入資料庫中（最新更新2013/09/18）
    '#   函式名稱：RunSQLCommand
    '#   傳入參數說明
    '# 　tmpSQL=SQL語法
    '# 　tnpCN = 資料庫連線
    '###########################################################################
    Public Sub RunSQLCommand(ByVal tmpSQL As String, _
                                      ByVal tmpCN As String)
        ' Opens a fresh connection for each statement; Using closes it even when ExecuteNonQuery
        ' throws, and the exception then reaches the caller.
        Using connection As New System.Data.OleDb.OleDbConnection(tmpCN)
            connection.Open()
            cmd = New System.Data.OleDb.OleDbCommand(tmpSQL, connection)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Overload chosen whenever values follow the connection string; every extra argument becomes a
    ''' command parameter.
    ''' </summary>
    Private Sub RunSQLCommand(ByVal tmpSQL As String, _
                                      ByVal tmpCN As String, _
                                      ByVal ParamArray tmpValues() As Object)
        Using connection As New System.Data.OleDb.OleDbConnection(tmpCN)
            connection.Open()
            cmd = New System.Data.OleDb.OleDbCommand(tmpSQL, connection)
            For Each tmpValue As Object In tmpValues
                ' OLE DB parameters are positional, so all of them can share the name '?'; only
                ' the order of tmpValues decides which placeholder each value fills.
                cmd.Parameters.AddWithValue("?", tmpValue)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' ADO counterpart used by the _20130918 savers: it runs tmpSQL on a connection the caller has
    ''' already opened and passes the values array to Command.Execute, which fills the '?'
    ''' placeholders in order. The caller owns the connection and closes it.
    ''' </summary>
    Private Sub ExecuteAdoCommand(ByVal tmpCN As ADODB.Connection, _
                                      ByVal tmpSQL As String, _
                                      ByVal ParamArray tmpValues() As Object)
        Dim adoCmd As New ADODB.Command
        adoCmd.ActiveConnection = tmpCN
        adoCmd.CommandText = tmpSQL
        ' Execute takes its parameter values as a single Object, so the whole array is passed as
        ' one argument.
        Dim adoParams As Object = tmpValues
        adoCmd.Execute(Parameters:=adoParams)
    End Sub
    '###########################################################################
    '#   更新日期：2013/09/18
    '#   函式名稱：SaveTQC2007CAIscore
    '#   傳入參數說明：strParm
    '# 　　　　　以“|”為分隔符號，依序是
    '# 　　　　　位置序列，檔案類型,准考證號,名字，配分
    '# 　　　　　na-0(准考證號原名),1-分數,2-批次代號
    '###########################################################################
    Public Function SaveTQC2007CAIscore(ByVal strParm As String) As Boolean
        Dim s() As String
        ' Uses the same seven-field layout as SaveTQC2007CAIscore_20130918 but goes through OleDb,
        ' and it always inserts into STD_Score whatever IsSingleScore holds.
        s = strParm.Split("|".ToCharArray)
        Dim strUpdateDate As String
        Try
            strUpdateDate = Now()
            strCommand = "Insert Into STD_Score(" & _
                    "AP," & _
                    "FileNum," & _
                    "ID," & _
                    "StuName," & _
                    "SourceScore," & _
                    "FinalScore," & _
                    "Topic," & _
                    "TestDay" & _
                    ") Values(?,?,?,?,?,?,?,?)"
            ' Example: 'Word 2010|F1|U001|Stu|100|85|T1' stores AP 'Word 2010', FileNum 'F1',
            ' SourceScore '100', FinalScore '85' and Topic 'T1', with the current time as TestDay.
            RunSQLCommand(strCommand, str2007CaiMDBCn, s(0), s(1), s(2), s(3), s(4), s(5), s(6), strUpdateDate)
            SaveTQC2007CAIscore = True
        Catch ex As Exception
            '無資料時會產生錯誤，因僅需記錄資料，不另顯示訊息
        Finally

        End Try
        ' Returns the function variable: True when the insert ran, otherwise its default False, so
        ' MAIN shows its own warning on failure.
        Return SaveTQC2007CAIscore
    End Function
    '###########################################################################
    '#  函式名稱：SaveT3score
    '#  傳入參數說明：strParm
    '# 　　　　　以“|”為分隔符號，依序是
    '# 　　　　　位置序列，檔案類型,准考證號,名字，配分
    '# 　　　　　na-0(准考證號原名),1-分數,2-批次代號
    '###########################################################################
    Public Function SaveT3score(ByVal strParm As String) As Boolean
        Dim s() As String
        ' Fields map in order to ExamplaceNo, ExamNo, ID, ExamID, Score and Status, so at least
        ' six are required.
        s = strParm.Split("|".ToCharArray)
        Try
            '直接至T3016DB.ans(即T3OA所用資料庫連線)進行存取，已由Word/Excel/PPT/Access介面取消
            strCommand = "Insert Into OAANS(" & _
                         "ExamplaceNo," & _
                         "ExamNo," & _
                         "ID," & _
                         "ExamID," & _
                         "Score," & _
                         "Status) Values(?,?,?,?,?,?)"
            ' Val converts the score text to a number; text with no leading digits becomes 0
            ' instead of raising an error.
            RunSQLCommand(strCommand, strT3MDBCn, s(0), s(1), s(2), s(3), Val(s(4)), s(5))
            SaveT3score = True
        Catch ex As Exception
            ' Unlike the other savers, this one shows the error to the user before returning
            ' False, and MAIN then tries a second row with score 0 and status N.
            MessageBox.Show(ex.Message)
        Finally

        End Try
        Return SaveT3score
    End Function
    '###########################################################################
    '#   函式名稱：SaveT3score_20130918
    '#   傳入參數說明：strParm
    '# 　　　　　以“|”為分隔符號，依序是
    '# 　　　　　位置序列，檔案類型,准考證號,名字，配分
    '# 　　　　　na-0(准考證號原名),1-分數,2-批次代號
    '###########################################################################
    Public Function SaveT3score_20130918(ByVal strParm As String) As Boolean
        Dim s() As String
        ' ADO variant of SaveT3score over the same ans.mdb connection string and OAANS columns;
        ' its errors are swallowed and only the False result reports them.
        s = strParm.Split("|".ToCharArray)
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim strUpdateDate As String
        Try
            cn = New ADODB.Connection
            rs = New ADODB.Recordset '建立Recordset物件
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            '開啟資料庫
            cn.ConnectionString = strT3MDBCn
            cn.Open()
            sql = "Insert Into OAANS(" & _
                         "ExamplaceNo," & _
                         "ExamNo," & _
                         "ID," & _
                         "ExamID," & _
                         "Score," & _
                         "Status) Values(?,?,?,?,?,?)"
            ExecuteAdoCommand(cn, sql, s(0), s(1), s(2), s(3), Val(s(4)), s(5))
            strUpdateDate = Now()

            SaveT3score_20130918 = True
        Catch ex As Exception
            '無資料時會產生錯誤，因僅需記錄資料，不另顯示訊息
        Finally
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
            cn = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Field layout as used below: s(0) mode, s(1) user ID, s(2) user name, s(3) Office type, s(4)
    ''' paper ID, s(5) question number, s(6) key folder, s(7) student folder, s(8) FileNum (N/CCU1)
    ''' or full mark (Y), s(9) Topic or ExamplaceNo, s(10) ExamNo (Y only).
    ''' </summary>
    Sub MAIN()
        ' Command() returns everything after the program name as one string, which is split only
        ' on '|', so no field may itself contain '|'.
        Dim args As String = Command()
        Dim s() As String
        Dim filenum As String = ""
        Dim oapaperId As String = ""
        Dim endScore As String = ""
        Dim checkNum As String = ""
        Dim tmpAnstr As String = ""
        Dim getFirstStr As String = ""
        Dim objStream As System.IO.StreamWriter = Nothing
        '##################################################################
        '若執行時未有參數傳入，則開啟單題評分視窗 mainForm
        If args.ToString = "" Then
            Application.Run(New mainForm)
            End
        End If
        '讀取命令行資料
        s = args.Split("|".ToCharArray)
        '儲存為全域變數
        CurrentUserID = s(1)
        CurrentUserName = s(2)
        ' Assigned before the mode check below, which ends the process for any value other than Y,
        ' N or CCU1.
        IsSingleScore = UCase(s(0))
        Try
            '解析檔案類別(W-Word,E-Excel,P-PowerPoint)及設定題號
            If InStr(UCase(s(3)), "WORD") Then
                getFirstStr = "W"
                ' filenum is the three-letter prefix of the key and answer file names, e.g. WPA
                ' for Word and EXA for Excel.
                filenum = "WPA"
                tmpAnstr = "本次評分題號：Word 2010 "
            ElseIf InStr(UCase(s(3)), "EXCEL") Then
                getFirstStr = "E"
                filenum = "EXA"
                tmpAnstr = "本次評分題號：Excel 2010 "
            ElseIf InStr(UCase(s(3)), "POWERPOINT") Then
                getFirstStr = "P"
                filenum = "PPA"
                tmpAnstr = "本次評分題號：PowerPoint 2010 "
            ElseIf InStr(UCase(s(3)), "ACCESS") Then
                getFirstStr = "A"
                filenum = "ACA"
                tmpAnstr = "本次評分題號：Access 2010 "
            End If
            oapaperId = s(4)
            endScore = s(5)
            'Check Path End
            If Right(s(7), 1) <> "\" Then
                s(7) = s(7) & "\"
            End If
            AnsPath = s(7)
            Dim sAsc As Text.ASCIIEncoding = New Text.ASCIIEncoding
            '#######判斷第一個執行參數，傳入參數不為Y,N或CCU1時結束程式######
            If UCase(s(0)) <> "Y" And UCase(s(0)) <> "N" And UCase(s(0)) <> "CCU1" Then
                MsgBox("不明的程式進入點，輸入參數有誤", MsgBoxStyle.Critical, "autoscore err")
                End
            End If
            '#####################################
            '判斷單一題號評分時，是否為開頭為0時之考生報名編號定義
            Dim ansDocxFile As String = ""
            Dim ansFile As String = ""
            Dim sDocxFile As String = ""
            ' A missing .ans stops getFiles; the check below reports it.
            Try
            If Len(s(5)) = 1 Then
                ' In N/CCU1 mode the key file is named from the paper ID s(4). Example:
                ' s(6)='C:\ans\', s(4)='12', s(5)='3' gives ansFile 'C:\ans\WPA012.ans' and
                ' checkNum '1203 題'.
                If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                    '下列程式有誤
                    'doc命名未含報名編號故以B010定義，故不同題號所造成評分結果
                    ansFile = s(6) & filenum & "0" & s(4) & ".ans"                  '變更命名方式
                    checkNum = s(4) & "0" & s(5) & " 題"
                    sDocxFile = getFiles(ansFile)
                Else
                    ' Y mode names the key file from the question number padded to two digits:
                    ' s(5)='3' gives 'C:\ans\WPA03.ans' and checkNum 'WPA03'.
                    ansFile = s(6) & filenum & "0" & s(5) & ".ans"
                    checkNum = filenum & "0" & s(5)
                    sDocxFile = getFiles(ansFile)
                    ' If the name from getFiles lacks the expected prefix, the two characters
                    ' starting at its first '0' become '0' plus s(5), e.g. 'WPA05.docx' becomes
                    ' 'WPA03.docx'. String.Replace changes every occurrence of that pair, not just
                    ' the first one.
                    If Not Mid(sDocxFile, 1, 5) = filenum & "0" & s(5) Then
                        sDocxFile = sDocxFile.ToString.Replace(sDocxFile.Substring(sDocxFile.IndexOf("0"), 2), "0" & s(5))
                    End If
                End If
            Else
                If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                    ansFile = s(6) & filenum & "0" & s(4) & ".ans"          '變更命名方式
                    checkNum = s(4) & s(5) & " 題"
                    sDocxFile = getFiles(ansFile)
                ElseIf IsSingleScore = "Y" Then
                    ' Example: s(5)='12' gives 'C:\ans\WPA12.ans' and checkNum 'WPA12'.
                    ansFile = s(6) & filenum & s(5) & ".ans" 'Y--只有oa/T3使用，且oa/T3只會傳入2位數題號(1001~9999)
                    checkNum = filenum & s(5)
                    sDocxFile = getFiles(ansFile)
                    ' The Mid statement overwrites characters 4 and 5, right after the
                    ' three-letter prefix, in place, e.g. 'WPA99.docx' becomes 'WPA12.docx'.
                    If Not Mid(sDocxFile, 1, 5) = filenum & s(5) Then
                        Mid(sDocxFile, 4, 2) = s(5)
                    End If
                End If
            End If
            Catch ex As System.IO.FileNotFoundException
            End Try
            目前作答題號 = checkNum


            ' Returning from MAIN here ends the run with no report written, since no stream has
            ' been opened yet.
            If Not System.IO.File.Exists(ansFile) Then
                MessageBox.Show(ansFile & "核分檔不存在")
                Return
            End If
            '依照不同的檔案型態修改附檔名
            Dim arrayAnsFile() As String
            ' Answer copies carry an underscore-ended extension, e.g. 'WPA03.docx' becomes
            ' 'WPA03.doc_'. The name may list several files separated by commas, and each entry is
            ' checked separately.
            If InStr(UCase(s(3)), "WORD") Then
                ansDocxFile = sDocxFile.Replace("docx", "doc_")
                arrayAnsFile = ansDocxFile.Split(",")
            ElseIf InStr(UCase(s(3)), "EXCEL") Then
                ansDocxFile = sDocxFile.Replace("xlsx", "xls_")
                arrayAnsFile = ansDocxFile.Split(",")
            ElseIf InStr(UCase(s(3)), "POWERPOINT") Then
                ansDocxFile = sDocxFile.Replace("pptx", "ppt_")
                arrayAnsFile = ansDocxFile.Split(",")
            ElseIf InStr(UCase(s(3)), "ACCESS") Then
                ansDocxFile = sDocxFile.Replace("accdb", "accd_")
                arrayAnsFile = ansDocxFile.Split(",")
            End If

            '確認標準答案(報名編號.docx/xlsx/pptx)存在
            For option_Language As Integer = 0 To arrayAnsFile.Length - 1
                ' Each listed answer file must exist under s(6); the first missing one ends the
                ' run.
                If Not System.IO.File.Exists(s(6) & arrayAnsFile(option_Language)) Then
                    MessageBox.Show(s(6) & arrayAnsFile(option_Language) & "標準答案檔不存在")
                    Return
                End If
            Next
            ' The wait cursor is restored only at the end of the success path.
            Cursor.Current = Cursors.WaitCursor
            Dim curDisk As String
            curDisk = Application.ExecutablePath.Substring(0, 3)
            '開啟明細檔或記錄檔(TQC+不會產生明細檔)
            If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                ' N and CCU1 overwrite score.txt in the student folder (append is False) in the
                ' system ANSI code page. The header pads a one-digit question number the same way
                ' checkNum does.
                objStream = New System.IO.StreamWriter(IIf(Right(s(7), 1) <> "\", s(7) & "\", s(7)) & "score.txt", False, System.Text.Encoding.Default)
                If Len(s(5)) = 1 Then
                    objStream.WriteLine(tmpAnstr & " 第 " & s(4) & "0" & s(5) & " 題    " & vbNewLine & _
                        "評分日期:" & Date.Now.ToString & vbNewLine)
                Else
                    objStream.WriteLine(tmpAnstr & " 第 " & s(4) & s(5) & " 題    " & vbNewLine & _
                        "評分日期:" & Date.Now.ToString & vbNewLine)
                End If
            Else
                ' Y mode appends to T3Oascore.log beside the program instead, so the results of
                ' successive runs accumulate in one file.
                objStream = New System.IO.StreamWriter(Application.StartupPath & "\T3Oascore.log", True, System.Text.Encoding.Default)
                objStream.WriteLine(vbNewLine & tmpAnstr & " " & checkNum & _
                    "     " & vbNewLine &
                    "評分日期:" & Date.Now.ToString & vbNewLine)
            End If

            ' Every running process of the matching Office program is killed before scoring,
            ' without saving, so unsaved work in any such window is lost.
            Dim officeProcesses() As Process
            Select Case getFirstStr
                Case "W"
                    officeProcesses = Process.GetProcessesByName("WINWORD")
                Case "E"
                    officeProcesses = Process.GetProcessesByName("EXCEL")
                Case "P"
                    officeProcesses = Process.GetProcessesByName("POWERPNT")
                Case "A"
                    officeProcesses = Process.GetProcessesByName("MSACCESS")
            End Select
            If officeProcesses.Length > 0 Then
                Dim iCount(officeProcesses.Length - 1) As Integer
                For num As Integer = 0 To officeProcesses.Length - 1
                    officeProcesses(num).Kill()
                Next
            End If
            ' Each branch follows the same order: set key and answer paths on the scorer, run
            ' execScore, write outputStr, then save. Try/Finally makes the scorer's Close run even
            ' if scoring throws, and that exception still reaches the outer Catch.
            Select Case getFirstStr
                Case "W"
                    Dim wScore As New WordScore
                    Try
                    wScore.ansFile = ansFile
                    wScore.aDocxPath = s(6)
                    wScore.sDocxPath = s(7)
                    wScore.sDocxFile = sDocxFile
                    wScore.aDocxFile = ansDocxFile
                    wScore.execScore()
                    objStream.WriteLine(wScore.outputStr)
                    ' s(8) becomes FileNum and s(9) Topic in the saved row, and the raw Score and
                    ' eScore are stored without rescaling.
                    If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                        objStream.WriteLine("本題原始配分:" & wScore.eScore & "，實得總分為" & wScore.Score)
                        '寫入一行資料至STD_Score.mdb(2007 Access資料庫中)
                        If Not SaveTQC2007CAIscore("Word 2010|" & s(8) & "|" & s(1) & "|" & _
                          s(2) & "|" & wScore.eScore & "|" & wScore.Score & "|" & s(9)) Then
                            MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                        End If

                    Else
                        ' Y mode saves a score rescaled to the full mark in s(8): Score 7 of
                        ' eScore 10 with s(8)=20 stores 14 with status Y. If that insert fails, a
                        ' row with score 0 and status N is attempted instead.
                        If Not SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|" & GetScore(Val(wScore.Score), Val(s(8)), Val(wScore.eScore)) & "|Y") Then
                            Try
                                SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|0|N")
                            Catch ex As Exception
                                MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                            End Try
                        End If

                        objStream.WriteLine(checkNum & "原始配分:" & wScore.eScore & "，實得總分為" & wScore.Score & "，經配分調整後實得總分為" & GetScore(Val(wScore.Score), Val(s(8)), Val(wScore.eScore)))

                    End If

                    ' The report is closed inside the branch, before the scorer's Close in
                    ' Finally.
                    objStream.Close()
                    Finally
                        wScore.Close()
                    End Try
                    ' TryKill is retried with a short pause until the delete succeeds or the
                    ' attempts run out, so a file that stays locked is left in place.
                    If Dir(s(7) & "\" & "*.abcd") <> "" Then
                        ' At most 10 attempts with 200 ms pauses, about 1.8 s in all; only the
                        ' Word branch clears *.abcd files from the student folder.
                        Dim abcdTries As Integer = 0
                        Do
                            If abcdTries > 0 Then Threading.Thread.Sleep(200)
                            abcdTries += 1
                        Loop Until TryKill(s(7), "*.abcd") OrElse abcdTries >= 10
                    End If
                Case "E"
                    Dim eScore As New ExcelScore
                    Try
                    eScore.ansFile = ansFile
                    eScore.aXlsxPath = s(6)
                    eScore.sXlsxPath = s(7)
                    eScore.sXlsxFile = sDocxFile
                    eScore.aXlsxFile = ansDocxFile
                    eScore.ansFile = ansFile
                    eScore.execScore()
                    objStream.WriteLine(eScore.outputStr)
                    If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                        objStream.WriteLine("本題原始配分:" & eScore.eScore & "，實得總分為" & eScore.Score)
                        If Not SaveTQC2007CAIscore("Excel 2010|" & s(8) & "|" & s(1) & "|" & _
                              s(2) & "|" & eScore.eScore & "|" & eScore.Score & "|" & s(9)) Then
                            MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                        End If
                    Else
                        ' Same rescaling through GetScore and the same status-N fallback as the
                        ' Word branch.
                        If Not SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|" & GetScore(Val(eScore.Score), Val(s(8)), Val(eScore.eScore)) & "|Y") Then
                            Try
                                SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|0|N")
                            Catch ex As Exception
                                MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                            End Try
                        End If

                        ' Unlike the Word, PowerPoint and Access log lines, this one has no
                        ' checkNum prefix.
                        objStream.WriteLine("本題原始配分:" & eScore.eScore & "，實得總分為" & eScore.Score & "，經配分調整後實得總分為" & GetScore(Val(eScore.Score), Val(s(8)), Val(eScore.eScore)))
                    End If

                    objStream.Close()
                    Finally
                        eScore.Close()
                    End Try
                Case "P"
                    Dim pScore As New PPTScore
                    Try
                    pScore.aPptxPath = s(6)
                    pScore.sPptxPath = s(7)
                    pScore.sPptxFile = sDocxFile
                    pScore.aPptxFile = ansDocxFile
                    pScore.ansFile = ansFile
                    pScore.execScore()
                    objStream.WriteLine(pScore.outputStr)
                    If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                        objStream.WriteLine("本題原始配分:" & pScore.eScore & "，實得總分為" & pScore.Score)
                        If Not SaveTQC2007CAIscore("PowerPoint 2010|" & s(8) & "|" & s(1) & "|" & _
                              s(2) & "|" & pScore.eScore & "|" & pScore.Score & "|" & s(9)) Then
                            MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                        End If
                    Else
                        ' Same rescaling and fallback as the Word branch, with the PowerPoint
                        ' scorer's Score and eScore.
                        If Not SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|" & GetScore(Val(pScore.Score), Val(s(8)), Val(pScore.eScore)) & "|Y") Then
                            Try
                                SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|0|N")
                            Catch ex As Exception
                                MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                            End Try
                        End If

                        objStream.WriteLine(checkNum & "原始配分:" & pScore.eScore & "，實得總分為" & pScore.Score & "，經配分調整後實得總分為" & GetScore(Val(pScore.Score), Val(s(8)), Val(pScore.eScore)))
                    End If
                    objStream.Close()
                    Finally
                        pScore.Close()
                    End Try
                Case "A"
                    Dim eScore As New AccessScore
                    Try
                    eScore.aAcdbPath = s(6)
                    eScore.sAcdbPath = s(7)
                    eScore.sAcdbFile = sDocxFile
                    eScore.aAcdbFile = ansDocxFile
                    eScore.ansFile = ansFile
                    eScore.execScore()
                    objStream.WriteLine(eScore.outputStr)
                    If IsSingleScore = "N" Or IsSingleScore = "CCU1" Then
                        objStream.WriteLine("本題原始配分:" & eScore.eScore & "，實得總分為" & eScore.Score)
                        If Not SaveTQC2007CAIscore("Access 2010|" & s(8) & "|" & s(1) & "|" & _
                              s(2) & "|" & eScore.eScore & "|" & eScore.Score & "|" & s(9)) Then
                            MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                        End If
                    Else
                        ' Same rescaling and fallback as the other branches, with the Access
                        ' scorer's results.
                        If Not SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|" & GetScore(Val(eScore.Score), Val(s(8)), Val(eScore.eScore)) & "|Y") Then
                            Try
                                SaveT3score(s(9) & "|" & s(10) & "|" & s(1) & "|" & s(5) & "|0|N")
                            Catch ex As Exception
                                MsgBox("成績無法儲存至資料庫中", MsgBoxStyle.Exclamation, )
                            End Try
                        End If

                        objStream.WriteLine(checkNum & "原始配分:" & eScore.eScore & "，實得總分為" & eScore.Score & "，經配分調整後實得總分為" & GetScore(Val(eScore.Score), Val(s(8)), Val(eScore.eScore)))
                    End If

                    objStream.Close()
                    Finally
                        eScore.Close()
                    End Try
            End Select
            ' Runs after any of the four branches and deletes leftover *.xxxx files in the temp
            ' folder, using the same 10-try, 200 ms retry.
            If Dir(AnsFilePath & "\" & "*.xxxx") <> "" Then
                Dim xxxxTries As Integer = 0
                Do
                    If xxxxTries > 0 Then Threading.Thread.Sleep(200)
                    xxxxTries += 1
                Loop Until TryKill(AnsFilePath, "*.xxxx") OrElse xxxxTries >= 10
            End If
            If IsSingleScore = "N" Then
                ' Only N mode opens Explorer on the student folder where score.txt was written;
                ' the returned process ID is not used.
                Dim runPath As Integer = Shell("explorer.exe " & IIf(Right(s(7), 1) <> "\", s(7) & "\", s(7)), AppWinStyle.NormalFocus)
            Else
            End If
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            ' Any error during the run closes the report if it was opened, shows the message and
            ' then ends the process with End.
            If objStream IsNot Nothing Then objStream.Close()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "MAIN Error")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Deletes files matching the wildcard pattern filePath inside the folder fileName; callers
    ''' pass the folder first and the pattern second. When Kill fails, including when nothing
    ''' matches, it returns False instead of throwing, so callers can loop on it.
    ''' </summary>
    Function TryKill(ByVal fileName As String, ByVal filePath As String) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Kill(fileName & "\" & filePath)
            bSuccess = True
        Catch ex As Exception

        End Try
        Return bSuccess
    End Function
End Module
