' Grades a student's Access database against decoded answer databases by running an answer rule
' file line by line. execScore drives the run: it starts two Access instances (StartAccess12),
' decodes the answer files and opens them in _ac1 (DecodeOpenFile), and opens each student file in
' _ac2. It then parses each rule, sends it to a Compare routine and closes the form or report the
' rule touched (closeObject). Each rule's parsed fields are written to shared fields that
' closeObject and addScoreHistory read, while _ScoreHistory, _Score, _eScore and _outputStr build
' up across rules. Setting sAcdbFile resets those totals, so it marks the start of a new grading
' run.
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Math
Imports System.Windows.Forms
Imports BELVIFEN2016_rsa

Partial Public Class CSFACCESS2016
    ''' <summary>
    ''' _ac1 holds the answer database and _ac2 the student database; closeObject selects between
    ''' them with 1 and 2.
    ''' </summary>
    Private _ac1 As Microsoft.Office.Interop.Access.Application
    Private _ac2 As Microsoft.Office.Interop.Access.Application

    ''' <summary>
    ''' File fields may hold several comma-separated names, which execScore and DecodeOpenFile split
    ''' and pair by position; _sAcdbFile names the files opened in _ac2.
    ''' </summary>
    Private _sAcdbFile As String, _sAcdbPath As String
    Private _aAcdbFile As String, _aAcdbPath As String
    ''' <summary>
    ''' Derived from _aAcdbFile in DecodeOpenFile, naming the decoded copies written into the answer
    ''' folder.
    ''' </summary>
    Private _dAcdbFile As String, _dAcdbPath As String
    Private _ansFile As String
    ''' <summary>
    ''' One record per scored rule, formatted num,result,score,message; execScore reads it back to
    ''' see whether any rule of the same question failed.
    ''' </summary>
    Private _ScoreHistory As String()
    Private _StrScore As String()
    Private _currentFile As String
    Private num As String
    ''' <summary>
    ''' Per-rule values parsed from the current answer line; closeObject and addScoreHistory read
    ''' these instead of taking parameters, so they must be set before those calls.
    ''' </summary>
    Private errMsg As String, thisScore As String, compare As String, objType As String
    Private objName As String, propertyName As String, objSub As String, objSubName As String
    Private _outputStr As String
    Private _Log As StreamWriter
    Private sFile As String()
    Private sFilecopy As String()
    Private _db1 As Access.Dao.Database, _db2 As Access.Dao.Database

    Public msg_dt As DataTable, progress As ProgressBar

    Public ReadOnly Property err_msg() As String
        Get
            Return _err_msg
        End Get
    End Property

    Public Property aAcdbPath() As String
        Get
            Return _aAcdbPath
        End Get
        Set(ByVal Value As String)
            _aAcdbPath = Value
        End Set
    End Property

    Public Property sAcdbPath() As String
        Get
            Return _sAcdbPath
        End Get
        Set(ByVal Value As String)
            _sAcdbPath = Value
        End Set
    End Property

    Public ReadOnly Property Score() As Integer
        Get
            Return _Score
        End Get
    End Property

    Public ReadOnly Property eScore As Integer
        Get
            Return _eScore
        End Get
    End Property

    Public ReadOnly Property outputStr As String
        Get
            Return _outputStr
        End Get
    End Property

    Public Property sAcdbFile() As String
        Get
            Return _sAcdbFile
        End Get
        Set(ByVal Value As String)
            ' execScore resets only _Score, so _eScore, _outputStr and the history keep
            ' accumulating until a new student file is assigned here.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If Not _ScoreHistory Is Nothing Then
                _ScoreHistory = Nothing
            End If
            _sAcdbFile = Value
        End Set
    End Property

    Public Property aAcdbFile() As String
        Get
            Return _aAcdbFile
        End Get
        Set(ByVal Value As String)
            _aAcdbFile = Value
        End Set
    End Property

    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal Value As String)
            _ansFile = Value
        End Set
    End Property

    Public Property eType() As String
        Get
            Return _eType
        End Get
        Set(ByVal Value As String)
            _eType = Value
        End Set
    End Property

    ''' <summary>
    ''' Both instances are created together, and only when _ac1 is Nothing; the missing-file path in
    ''' execScore sets both back to Nothing, so the next run recreates them.
    ''' </summary>
    Public Sub StartAccess12()
        If _ac1 Is Nothing Then
            _ac1 = New Microsoft.Office.Interop.Access.Application
            _ac2 = New Microsoft.Office.Interop.Access.Application
        End If
    End Sub

    ''' <summary>
    ''' Appends one record, growing the array by one slot unless its last slot is still empty. The
    ''' record joins num, res and the current thisScore and errMsg with commas, e.g.
    ''' "第3題:,False,0,msg", and execScore splits it on commas and uses indices 0, 1 and 3.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg
    End Sub

    ''' <summary>
    ''' Decodes each answer file into the answer folder and opens it in _ac1; StartAccess12 must run
    ''' first, and _aAcdbFile, _aAcdbPath and _sAcdbFile must already be set.
    ''' </summary>
    Public Sub DecodeOpenFile()
        Dim aFiles() As String, dFiles() As String, sFiles() As String
        Dim i As Integer
        ' Example: "q1.accd_,q2.accd_" becomes "q1.xxxx,q2.xxxx", so aFiles(i) and dFiles(i) refer
        ' to the same answer.
        _dAcdbFile = _aAcdbFile.Replace(".accd_", ".xxxx")
        _dAcdbPath = _aAcdbPath
        AnsFilePath = _aAcdbPath

        If Microsoft.VisualBasic.Right(_dAcdbPath, 1) <> "\" Then
            _dAcdbPath = _dAcdbPath & "\"
        End If

        aFiles = _aAcdbFile.Split(",")
        dFiles = _dAcdbFile.Split(",")
        sFiles = _sAcdbFile.Split(",")
        _fileCount = aFiles.Length
        ' With a single answer file, the first student file name is kept as _currentFile.
        If _fileCount = 1 Then _currentFile = sFiles(0)
        For i = 0 To aFiles.Length - 1
            Call DecodeAnswer(_aAcdbPath & "\" & aFiles(i), AnsFilePath & "\" & dFiles(i))
            ' Each pass closes the previous database, so after the loop only the last decoded file
            ' stays open and _db1 refers to it.
            If Not _ac1.CurrentDb Is Nothing Then _ac1.CloseCurrentDatabase()
            _ac1.OpenCurrentDatabase(AnsFilePath & "\" & dFiles(i))
            _db1 = _ac1.CurrentDb
        Next
    End Sub

    Private Sub check()

    End Sub

    ''' <summary>
    ''' Setup order matters: Access instances, then decoded answer files, then the log, then the
    ''' student files, and only then the rule loop.
    ''' </summary>
    Public Sub execScore()
        check()
        If _err_msg <> "" Then Exit Sub  '檢查基本檔案

        StartAccess12()
        DecodeOpenFile()
        Dim Lno As Integer = -1

        Dim theLine As Integer = 0
        _Score = 0
        ' Opened in append mode, so every run adds to the same debug log; both exit paths below
        ' close it.
        _Log = New StreamWriter(AppPath & "\" & log_DebugLog, True)
        _Log.WriteLine("本次評分題號：ACCESS 2016 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

        sFile = _sAcdbFile.Split(",")
        sFilecopy = _sAcdbFile.Split(",")

        For i As Integer = 0 To sFile.Length - 1 Step 1 '新增多檔機制
            If File.Exists(_sAcdbPath & "\" & sFile(i)) = True Then
                ' Keeps a copy beside each student file with its extension swapped, e.g.
                ' "exam.accdb" becomes "exam.abcd"; a name without a dot makes Substring throw
                ' outside the Try. The original file is what gets opened, and only the last
                ' student file stays open as _db2.
                Dim v As String = sFilecopy(i).Substring(sFilecopy(i).LastIndexOf("."))
                sFilecopy(i) = sFilecopy(i).Replace(v, ".abcd")
                File.Copy(_sAcdbPath & "\" & sFile(i), _sAcdbPath & "\" & sFilecopy(i), True)
                ' set_data is called with True to obtain a row number Lno, and later with that Lno
                ' and False to update the same row.
                Lno = set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                If Not _ac2.CurrentDb Is Nothing Then _ac2.CloseCurrentDatabase()
                _ac2.OpenCurrentDatabase(_sAcdbPath & "\" & sFile(i))
                _db2 = _ac2.CurrentDb
                set_data("開啟學生做答檔", "開啟成功", Lno, False, msg_dt)
            Else
                '檔案不存在
                set_data("開啟學生做答檔", "開啟失敗", Lno, False, msg_dt)
                ' A missing student file ends the run here: both Access instances quit with
                ' save-all and are released, and _Score stays 0.
                _outputStr = "找不到" & sFile(i) & "檔案，無法評分"
                _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveAll)
                _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveAll)
                _ac1 = Nothing
                _ac2 = Nothing
                _Log.Close()
                Exit Sub
            End If
        Next

        ' Only the first line is read through sr; the rules come from ra.get_ans_data, and the
        ' loop ends when that returns Nothing.
        Dim sr As New StreamReader(_ansFile)
        Dim s2 As String
        s2 = sr.ReadLine
        Dim lineNo As Integer = 0
        Dim ra As New anw
        ra.SrcFile = _ansFile
        Dim stxt As String
        ' Declared once for all rules, so it keeps its last value until a Compare call in the
        ' Select assigns it again.
        Dim is_success As Boolean

        'progress.Maximum  = 解答程式行數
        If (Not progress Is Nothing) Then
            progress.Maximum = GetTotalLines(_ansFile)
            progress.Value = 0
        End If

        Do
            Try
                lineNo = lineNo + 1
                If (Not progress Is Nothing) Then progress.Value = lineNo
                stxt = ra.get_ans_data(lineNo)
                If stxt Is Nothing Then Exit Do
                lineNo = lineNo + ra.lines

                ' A rule line is split on "|": 0 error-text key, 1 question number, 2 points, 3
                ' compare code, 4 object type, 5 object name, 6 sub-object, 7 sub-object name, 8
                ' property. A line with fewer than nine fields throws into the Catch and is
                ' skipped, and a line without "|" is ignored.
                If stxt.IndexOf("|") <> -1 Then
                    _StrScore = stxt.Split("|")
                    errMsg = get_err_txt(_StrScore(0))
                    errMsg = errMsg.Replace("<1>", _StrScore(5))
                    ' In the error text, <1> becomes field 5 and <2> becomes field 7, or the part
                    ' after its comma, e.g. "Form1,Caption" gives "Caption".
                    If _StrScore(7).IndexOf(",") > -1 Then
                        errMsg = errMsg.Replace("<2>", _StrScore(7).Split(",")(1))
                    Else
                        errMsg = errMsg.Replace("<2>", _StrScore(7))
                    End If
                    num = "第" & _StrScore(1).Trim & "題:"
                    thisScore = _StrScore(2).Trim
                    compare = _StrScore(3).Trim
                    objType = _StrScore(4).Trim
                    objName = _StrScore(5).Trim
                    objSub = _StrScore(6).Trim
                    objSubName = _StrScore(7).Trim
                    propertyName = getPropertyName(_StrScore(8).Trim)

                    ' An error text starting with an apostrophe disables the rule: it is skipped
                    ' before scoring, although the shared fields above have already been
                    ' overwritten.
                    If errMsg.Substring(0, 1) = "'" Then
                        Continue Do
                    End If


                    Lno = set_data("評分" & num, "評分中", 0, True, msg_dt)


                    ' compare is a string matched against numeric cases. getObject takes the same
                    ' 1 and 2 selectors that closeObject maps to _ac1 and _ac2; code 25 reuses
                    ' Compare1.
                    Select Case compare
                        Case 1
                            Dim objValue = getObject(2, 0)
                            Dim anwvalue = getObject(1, 0)
                            is_success = Compare1(anwvalue, objValue)
                        Case 2
                            is_success = Compare2()
                        Case 3
                            is_success = Compare3()
                        Case 4
                            is_success = Compare4()
                        Case 5
                            is_success = Compare5()
                        Case 6
                            is_success = Compare6()
                        Case 7
                            Dim objValue = getObject(2, 0)
                            is_success = Compare7(objValue)
                        Case 8
                            is_success = Compare8()
                        Case 9
                            Dim objValue = getObject(2, 0)
                            is_success = Compare9(objValue)
                        Case 10
                            Dim objValue = getObject(2, 0)
                            is_success = Compare10(objValue)
                        Case 11
                            Dim anwValue = getObject(1, 0)
                            Dim objValue = getObject(2, 0)
                            is_success = Compare11(anwValue, objValue)
                        Case 12
                            Dim objValue = getObject(2, 0)
                            is_success = Compare12(objValue)
                        Case 13
                            Dim objValue = Nothing
                            objValue = getObject(2, 0)
                            is_success = Compare13(objValue)
                        Case 14
                            is_success = Compare14()
                        Case 15
                            is_success = Compare15()
                        Case 16
                            is_success = Compare16()
                        Case 17
                            Dim anwValue = getObject(1, 0)
                            Dim objValue = getObject(2, 0)
                            is_success = Compare17(anwValue, objValue)
                        Case 18
                            Dim anwValue = getObject(1, 0)
                            Dim objValue = getObject(2, 0)
                            is_success = Compare18(anwValue, objValue)
                        Case 19
                            Dim objValue = getObject(2, 0)
                            is_success = Compare19(objValue)
                        Case 20
                            Dim objValue = getObject(2, 0)
                            is_success = Compare20(objValue)
                        Case 21
                            Dim objValue = getObject(2, 0)
                            is_success = Compare21(objValue)
                        Case 22
                            Dim objValue = getObject(2, 0)
                            is_success = Compare22(objValue)
                        Case 23
                            Dim anwValue = getObject(1, 0)
                            Dim objValue = getObject(2, 0)
                            is_success = Compare23(anwValue, objValue)
                        Case 24
                            Dim objValue = getObject(2, 0)
                            is_success = Compare24(objValue)
                        Case 25
                            Dim objValue = getObject(2, 0)
                            Dim anwValue = getObject(1, 0)
                            is_success = Compare1(anwValue, objValue)
                        Case 26
                            Dim objValue = Nothing
                            objValue = getObject(2, 0)
                            is_success = Compare26(objValue)
                        Case 27
                            Dim objValue = Nothing
                            objValue = getObject(2, 0)
                            is_success = Compare27(objValue)
                        Case 29  '直接給回傳的is_success
                            is_success = Compare29()

                    End Select
                    ' The rule's form or report is closed in both databases before its result is
                    ' recorded.
                    set_data("評分第" & num & "題", "評分完成", Lno, False, msg_dt)
                    closeObject(1)
                    closeObject(2)


                    addScoreHistory(num, is_success.ToString)  '標上成功或失敗
                    ' _eScore adds every rule's points, earned or not, so it ends as the maximum
                    ' possible score.
                    _eScore += Convert.ToInt32(thisScore)    '滿分
                    Dim addthisScore As Boolean = True
                    Dim scoremsg As String = ""
                    Dim retStr As String()
                    ' A rule with positive points scores its question: it scans the whole history
                    ' and withholds the points if any record for the same num failed, collecting
                    ' those messages in history order. Example: for 第3題, rule A (0 points) fails
                    ' and rule B (5 points) passes; A's False record blocks the 5 points, and A's
                    ' message is output.
                    If Convert.ToInt32(thisScore) > 0 Then
                        addthisScore = True
                        If _ScoreHistory.Length > 0 Then
                            For v As Integer = _ScoreHistory.Length - 1 To 0 Step -1
                                retStr = _ScoreHistory(v).Split(",")
                                ' addScoreHistory stores the Boolean as "True" or "False", hence
                                ' the lowercase comparison.
                                If retStr(1).ToLower = "false" Then
                                    ' The match includes the 題 after the number, so "第1題:" does
                                    ' not match records of question 11.
                                    If retStr(0).IndexOf(num) > -1 Then
                                        addthisScore = False
                                        scoremsg = retStr(3) & vbCrLf & scoremsg
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Zero-point rules never change _Score or _outputStr; they only leave history
                    ' records.
                    If addthisScore And Convert.ToInt32(thisScore) > 0 Then     '評分結果如果正確就加分
                        _Score = _Score + Convert.ToInt32(thisScore)
                        _outputStr = _outputStr & num & "設定正確，得" & thisScore & "分" & vbCrLf

                    ElseIf Not addthisScore And Convert.ToInt32(thisScore) > 0 Then
                        _outputStr = _outputStr & num & scoremsg & vbCrLf
                    End If

                End If
            Catch ex As Exception
                ' An exception anywhere in a rule closes the current form or report in both
                ' databases and moves on to the next line; a rule that throws before
                ' addScoreHistory leaves no record.
                closeObject(1)
                closeObject(2)
            End Try
        Loop While s2 IsNot Nothing
        sr.Close()

        ' A completed run leaves both Access instances open; only the missing-file path quits
        ' them.
        _Log.Close()
    End Sub

    ''' <summary>
    ''' Closes the form or report named by the shared objName in _ac1 (sType 1) or _ac2 (sType 2).
    ''' objType 4 or 12 is treated as a form and 5 as a report; other types are left open.
    ''' </summary>
    Public Sub closeObject(ByVal sType As Integer)
        Dim ac As Microsoft.Office.Interop.Access.Application
        If sType = 1 Then
            ac = _ac1
        ElseIf sType = 2 Then
            ac = _ac2
        End If
        If objType = 4 Or objType = 12 Then
            ' With is_modal set, the form is reopened in design view so the Modal setting can be
            ' written back and saved into the file.
            If is_modal Then
                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSavePrompt)
                ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Access.AcWindowMode.acWindowNormal)
                ac.Forms(objName).Modal = is_modal
                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSaveYes)
            Else
                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSavePrompt)
            End If

        ElseIf objType = 5 Then
            ac.DoCmd.Close(Access.AcObjectType.acReport, objName, Access.AcCloseSave.acSavePrompt)
        End If
    End Sub
End Class
