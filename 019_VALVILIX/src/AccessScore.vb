' Scores a student's Access database against a reference database by reading an answer-key file
' line by line through decodeChar. execScore drives the run: StartAccess12 creates two Access
' instances, DecodeOpenFile prepares and opens the reference database in _ac1, and each student
' file is backed up and opened in _ac2. Every later key line is split into the shared fields
' (errMsg, num, thisScore, compare, objType and the rest), and its compare code picks a CompareN
' check. closeObject then closes the form or report in both instances, and addScoreHistory records
' the outcome. Score, eScore and outputStr carry the results, and setting sAcdbFile clears them
' for a new run.
Imports Microsoft.Office.Interop


Partial Public Class AccessScore

    ''' <summary>
    ''' Access instance that holds the database written by DecodeAnswer from aAcdbFile; getObject(1,
    ''' …) and closeObject(1) work on this side.
    ''' </summary>
    Private _ac1 As Microsoft.Office.Interop.Access.Application
    ''' <summary>
    ''' Access instance that holds the student's file; getObject(2, …) and closeObject(2) work on
    ''' this side.
    ''' </summary>
    Private _ac2 As Microsoft.Office.Interop.Access.Application
    Private _sAcdbFile As String
    Private _sAcdbPath As String
    Private _aAcdbFile As String
    Private _aAcdbPath As String
    Private _dAcdbFile As String
    Private _dAcdbPath As String
    Private _ansFile As String
    ''' <summary>
    ''' One entry per scored key line, "num,result,score,errMsg", appended by addScoreHistory and
    ''' searched by question text in execScore.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' Fields of the key line currently being scored, after decodeChar and a split on "|".
    ''' </summary>
    Private _StrScore() As String
    Private _currentFile As String
    ''' <summary>
    ''' These fields hold the current key line's values. addScoreHistory reads thisScore and errMsg,
    ''' and closeObject reads objType and objName, so they must be set before either is called.
    ''' </summary>
    Dim num As String
    Dim errMsg As String
    Dim thisScore As String
    Dim compare As String
    Dim objType As String
    Dim objName As String
    Dim propertyName As String
    Dim objSub As String
    Dim objSubName As String


    Private _outputStr As String
    Private _eType As Integer

    Private _Log As System.IO.StreamWriter

    ''' <summary>
    ''' sFile holds the student file names from sAcdbFile; sFilecopy holds the same names with the
    ''' extension changed to ".abcd" for the backup copies.
    ''' </summary>
    Dim sFile() As String
    Dim sFilecopy() As String


    ''' <summary>
    ''' CurrentDb of _ac1 and _ac2, refreshed each time a database is opened in that instance.
    ''' </summary>
    Private _db1 As Microsoft.Office.Interop.Access.Dao.Database
    Private _db2 As Microsoft.Office.Interop.Access.Dao.Database



    Public Property aAcdbPath() As String
        Set(ByVal value As String)
            _aAcdbPath = value
        End Set
        Get
            Return _aAcdbPath
        End Get
    End Property

    Public Property sAcdbPath() As String
        Set(ByVal value As String)
            _sAcdbPath = value
        End Set
        Get
            Return _sAcdbPath
        End Get
    End Property


    ''' <summary>
    ''' Sum of thisScore over questions whose positive-score line had no earlier failed check with
    ''' the same question text.
    ''' </summary>
    Public ReadOnly Property Score() As Integer
        Get
            Return _Score
        End Get
    End Property

    ''' <summary>
    ''' Sum of thisScore over every scored key line, whether it passed or not.
    ''' </summary>
    Public ReadOnly Property eScore() As Integer
        Get
            Return _eScore
        End Get
    End Property

    Public ReadOnly Property outputStr() As String
        Get
            Return _outputStr
        End Get
    End Property


    Public Property sAcdbFile() As String

        Set(ByVal value As String)
            ' Assigning a student file starts a fresh run: both totals, the output text and the
            ' history are cleared here.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If _ac1 IsNot Nothing Then

            End If
            If _ScoreHistory IsNot Nothing Then
                _ScoreHistory = Nothing
            End If
            _sAcdbFile = value
        End Set

        Get
            Return _sAcdbFile
        End Get

    End Property

    Public Property aAcdbFile() As String

        Set(ByVal value As String)

            _aAcdbFile = value
        End Set

        Get
            Return _aAcdbFile
        End Get

    End Property

    Public Property ansFile() As String

        Set(ByVal value As String)

            _ansFile = value
        End Set

        Get
            Return _ansFile
        End Get

    End Property

    Public Property eType() As String

        Set(ByVal value As String)

            _eType = value
        End Set

        Get
            Return _eType
        End Get

    End Property


    ''' <summary>
    ''' Both instances are created together and only when _ac1 is Nothing, so execScore's
    ''' missing-file path, which sets them to Nothing, makes the next call build new ones.
    ''' </summary>
    Public Sub StartAccess12()
        If _ac1 Is Nothing Then
            _ac1 = New Access.Application()
            _ac2 = New Access.Application()
        End If
    End Sub

    ''' <summary>
    ''' Grows the array by one slot unless the last slot is still empty, then writes into that last
    ''' slot. The num parameter is used, but score and message come from the thisScore and errMsg
    ''' fields.
    ''' </summary>
    Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg
    End Sub

    Public Sub test()
    End Sub

    ''' <summary>
    ''' Must run after StartAccess12, because it calls methods on _ac1.
    ''' </summary>
    Public Sub DecodeOpenFile()

        ' One Replace over the whole comma list, e.g. "a.accd_,b.accd_" becomes "a.xxxx,b.xxxx",
        ' so dAcdbFiles always has the same count as aAcdbFiles.
        _dAcdbFile = _aAcdbFile.Replace(".accd_", ".xxxx")
        _dAcdbPath = AnsPath

        ' AnsFilePath is overwritten with the folder of aAcdbFile; the loop below writes and opens
        ' the target files there.
        AnsFilePath = _aAcdbPath

        If Strings.Right(_dAcdbPath, 1) <> "\" Then
            _dAcdbPath = _dAcdbPath & "\"
        End If

        Dim aAcdbFiles As String()
        Dim dAcdbFiles As String()
        Dim sAcdbFiles As String()
        aAcdbFiles = _aAcdbFile.Split(",")
        dAcdbFiles = _dAcdbFile.Split(",")
        sAcdbFiles = _sAcdbFile.Split(",")

        ' The lists are paired by index, so sAcdbFile needs at least as many names as aAcdbFile
        ' when there is more than one file.
        _fileCount = aAcdbFiles.Length

        If _fileCount = 1 Then
            _currentFile = sAcdbFiles(0)
        End If

        Dim i As Integer
        ' Each pass closes the previous database in _ac1 before opening the next one, so only the
        ' last file in the list stays open as _db1.
        For i = 0 To aAcdbFiles.Length - 1
            DecodeAnswer(_aAcdbPath + "\" + aAcdbFiles(i), AnsFilePath + "\" + dAcdbFiles(i))
            If Not _ac1.CurrentDb Is Nothing Then _ac1.CloseCurrentDatabase()
            _ac1.OpenCurrentDatabase(AnsFilePath + "\" + dAcdbFiles(i))
            _db1 = _ac1.CurrentDb
        Next

    End Sub

    ''' <summary>
    ''' Setting sAcdbFile before each call gives totals for that file alone, since otherwise Score,
    ''' eScore and the history keep growing.
    ''' </summary>
    Public Sub execScore()

        Dim rowCount As Long
        Dim percent As Double
        Dim compareRes As Boolean
        Dim StartCol As Integer
        Dim StartRow As Integer
        ' StartAccess12 must come first, since DecodeOpenFile and the loop below use _ac1 and
        ' _ac2.
        StartAccess12()
        DecodeOpenFile()

        Dim strLine As String



        Dim rFile As New IO.StreamReader(_ansFile)
        Dim i As Integer = 0
        Dim dirName As String
        dirName = System.Windows.Forms.Application.StartupPath
        ' The debug log is written to a file in the program's startup folder; both exit paths
        ' close it along with the key reader.
        _Log = New IO.StreamWriter(dirName + "\" + log_DebugLog)

        sFile = _sAcdbFile.Split(",")
        sFilecopy = _sAcdbFile.Split(",")
        Dim tempStr As String
        For i = 0 To sFile.Length - 1
            If System.IO.File.Exists(_sAcdbPath + "\" + sFile(i)) Then
                ' The text after the last dot is swapped for ".abcd", e.g. "stu.accdb" becomes
                ' "stu.abcd", and the copy overwrites any earlier one. The copy is made before the
                ' original is opened in _ac2.
                tempStr = sFilecopy(i).Substring(sFilecopy(i).LastIndexOf("."))
                sFilecopy(i) = sFilecopy(i).Replace(tempStr, ".abcd")
                System.IO.File.Copy(_sAcdbPath + "\" + sFile(i), _sAcdbPath + "\" + sFilecopy(i), True)
                If Not _ac2.CurrentDb Is Nothing Then _ac2.CloseCurrentDatabase()
                _ac2.OpenCurrentDatabase(_sAcdbPath + "\" + sFile(i))
                _db2 = _ac2.CurrentDb
            Else
                ' A message box appears only when IsSingleScore is "N", but outputStr is set and
                ' both Access instances are shut down in every case before returning.
                If IsSingleScore = "N" Then
                    System.Windows.Forms.MessageBox.Show("學生做答檔不存在，請儲存正確檔名，再繼續評分。")
                End If
                _outputStr = "找不到" & sFile(i) & "檔案，無法評分"
                _ac1.Quit(Access.AcQuitOption.acQuitSaveAll)
                _ac2.Quit(Access.AcQuitOption.acQuitSaveAll)
                _ac1 = Nothing
                _ac2 = Nothing
                rFile.Close()
                _Log.Close()
                Exit Sub
            End If
        Next


        i = 0
        Do
            strLine = rFile.ReadLine

            ' The first line is a header. Its decoded form "rowCount,StartRow", e.g. "40000,9",
            ' gives rowCount 40000 and StartRow 9. The line at i = 1 is read and then passed over
            ' without scoring.
            If i = 0 Then
                StartCol = 123
                Dim linStr As String = decodeChar(strLine, StartCol)
                rowCount = Convert.ToInt32(linStr.Substring(0, linStr.IndexOf(",")))
                StartRow = Convert.ToInt32(linStr.Substring(linStr.IndexOf(",") + 1))

                eProgress.Show()
                If IsSingleScore = "CCU1" Then
                    eProgress.Label1.Text = "檔案處理中，請稍候.."
                Else
                    eProgress.Label1.Text = "目前正在評 " & 目前作答題號
                End If

                System.Windows.Forms.Application.DoEvents()

                ' Progress step per key line, e.g. with Maximum 100 and StartRow 9 each line is
                ' worth 100 / 10 = 10.
                percent = eProgress.pg.Maximum / (StartRow + 1)
            Else
                If i > 1 Then
                    System.Windows.Forms.Application.DoEvents()
                    If i * percent >= eProgress.pg.Value Then
                        eProgress.pg.Value = eProgress.pg.Maximum.ToString
                    Else
                        eProgress.pg.Value = i * percent
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Application.DoEvents()
                    eProgress.Focus()
                    System.Windows.Forms.Application.DoEvents()

                    ' The decodeChar argument for body lines comes from the header, e.g. rowCount
                    ' 40000 gives 40000 Mod 32768 = 7232.
                    StartCol = (rowCount Mod 32768)
                    ' An empty line ends scoring just as the end of file does.
                    If strLine = "" Or strLine Is Nothing Then
                        Exit Do
                    End If
                    Dim linStr As String = decodeChar(strLine, StartCol)

                    Debug.Print(linStr)
                    ' Field order: 0 error message, 1 question number, 2 points, 3 compare code, 4
                    ' object type, 5 object name, 6 and 7 sub-object, 8 property passed through
                    ' getPropertyName.
                    _StrScore = linStr.Split("|")

                    errMsg = _StrScore(0)
                    num = "第" & _StrScore(1).Trim & "題:"
                    thisScore = _StrScore(2).Trim
                    compare = _StrScore(3).Trim
                    objType = _StrScore(4).Trim
                    objName = _StrScore(5).Trim
                    objSub = _StrScore(6).Trim
                    objSubName = _StrScore(7).Trim
                    propertyName = getPropertyName(_StrScore(8).Trim)

                    ' A message starting with an apostrophe skips the line entirely: no check runs
                    ' and nothing is added to the history or totals.
                    If errMsg.Substring(0, 1) = "'" Then
                        GoTo nextLine
                    Else
                        Debug.Print(num & " " & objName & "  " & errMsg)
                    End If


                    ' Codes 1, 11, 17 and 18 fetch objects from both instances, while 7, 9, 10,
                    ' 12, 13, 19, 20 and 22 fetch only the student-side one.
                    Select Case compare
                        Case "1"
                            Dim _comObject1 As Object
                            Dim _comObject2 As Object

                            _comObject2 = getObject(2, 0)
                            _comObject1 = getObject(1, 0)
                            compareRes = Compare1(_comObject1, _comObject2)
                        Case "2"
                            compareRes = Compare2()
                        Case "3"
                            compareRes = Compare3()
                        Case "4"
                            compareRes = Compare4()
                        Case "5"
                            compareRes = Compare5()
                        Case "6"
                            compareRes = Compare6()
                        Case "7"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare7(_comObject2)
                        Case "8"
                            compareRes = Compare8()
                        Case "9"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare9(_comObject2)
                        Case "10"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare10(_comObject2)
                        Case "11"
                            Dim _comObject1 As Object
                            Dim _comObject2 As Object
                            _comObject1 = getObject(1, 0)
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare11(_comObject1, _comObject2)
                        Case "12"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare12(_comObject2)
                        Case "13"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare13(_comObject2)
                        Case "14"
                            compareRes = Compare14()
                        Case "15"
                            compareRes = Compare15()
                        Case "16"
                            compareRes = Compare16()
                        Case "17"
                            Dim _comObject1 As Object
                            Dim _comObject2 As Object
                            _comObject1 = getObject(1, 0)
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare17(_comObject1, _comObject2)

                        Case "18"
                            Dim _comObject1 As Object
                            Dim _comObject2 As Object
                            _comObject1 = getObject(1, 0)
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare18(_comObject1, _comObject2)
                        Case "19"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare19(_comObject2)
                        Case "20"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare20(_comObject2)
                        Case "22"
                            Dim _comObject2 As Object
                            _comObject2 = getObject(2, 0)
                            compareRes = Compare22(_comObject2)
                    End Select

                    ' Open forms or reports are closed in both instances after every check, so the
                    ' next line's getObject starts from a closed object.
                    closeObject(1)
                    closeObject(2)

                    ' Recorded before the pass/fail decision below, so the current line's own
                    ' result is part of the history it searches.
                    addScoreHistory(num, compareRes.ToString)
                    _eScore = _eScore + Convert.ToInt32(thisScore)
                    Dim isOK As Boolean = True
                    Dim errStr As String = ""
                    ' Lines with zero points act only as checks. Only a line with positive points
                    ' awards or denies marks, based on every recorded failure for that question.
                    If Convert.ToInt32(thisScore) > 0 Then
                        isOK = True
                        If _ScoreHistory.Length > 0 Then
                            For ii As Integer = _ScoreHistory.Length - 1 To 0 Step -1
                                Dim histFields() As String = _ScoreHistory(ii).Split(",")
                                If histFields(1).ToLower = "false" Then
                                    ' The "第" prefix and ":" suffix keep questions apart, e.g.
                                    ' "第1題:" is not found inside "第11題:".
                                    If histFields(0).IndexOf(num) > -1 Then
                                        isOK = False
                                        ' Walking the history backwards while prepending keeps the
                                        ' messages in their original order.
                                        errStr = histFields(3) & vbCrLf & errStr
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If isOK And Convert.ToInt32(thisScore) > 0 Then
                        _Score = _Score + Convert.ToInt32(thisScore)
                        _outputStr = _outputStr & num & "設定正確，得" & thisScore & "分" & vbCrLf
                    ElseIf Not isOK And Convert.ToInt32(thisScore) > 0 Then
                        _outputStr = _outputStr & num & errStr & vbCrLf
                    End If

                End If
            End If
nextLine:
            i = i + 1
        Loop While Not strLine Is Nothing

        rFile.Close()

        _Log.Close()

    End Sub



    ''' <summary>
    ''' sType 1 picks _ac1 and 2 picks _ac2. objType 4 or 12 is closed as a form and 5 as a report;
    ''' any other type is left open.
    ''' </summary>
    Sub closeObject(ByVal sType As Integer)

        Dim ac As Access.Application
        If sType = 1 Then
            ac = _ac1
        ElseIf sType = 2 Then
            ac = _ac2
        End If

        If objType = 4 Or objType = 12 Then
            ' The form is closed, reopened in design view, given Modal = is_modal and saved, so
            ' the setting is stored in that database before the next line.
            If is_modal Then

                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSavePrompt)
                ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings, Access.AcWindowMode.acWindowNormal)
                ac.Forms(objName).Modal = is_modal

                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSaveYes)
            Else
                ' Without is_modal, the form or report closes with acSavePrompt.
                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSavePrompt)
            End If
        ElseIf objType = 5 Then
            ac.DoCmd.Close(Access.AcObjectType.acReport, objName, Access.AcCloseSave.acSavePrompt)
        End If

    End Sub

End Class
