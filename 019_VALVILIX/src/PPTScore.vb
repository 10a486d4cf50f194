' Grades a student's PowerPoint files by driving PowerPoint through COM interop and checking them
' against answer presentations, line by line from an encoded answer key. execScore starts
' PowerPoint, has DecodeOpenFile prepare and open the answer files, backs up and opens each
' student file, then reads the key file: the first line gives counts and later lines each describe
' one check, dispatched by a compare code to the CompareN methods. The per-check fields (num,
' errMsg, thisScore, propertyName and the others) are filled by execScore for each line and read
' by get_value and addScoreHistory, so those two only make sense while a line is being processed.
' Set the path, file and ansFile properties before calling execScore; setting sPptxFile also
' clears the previous results.
Imports System.IO
Imports Microsoft.Office.Interop.PowerPoint

Partial Public Class PPTScore
    Private _pt As Microsoft.Office.Interop.PowerPoint.Application
    Private _sPptxPath As String
    Private _sPptxFile As String
    ''' <summary>
    ''' Comma-separated list of answer file names; DecodeOpenFile splits it and pairs each entry by
    ''' index with the student list.
    ''' </summary>
    Private _aPptxFile As String
    Private _aPptxPath As String
    Private _dPptxFile As String  '解密檔案名稱
    Private _dPptxPath As String  '解密檔案路徑
    Private _ansFile As String
    ''' <summary>
    ''' Number of answer files; when above 1, each key line names the file it applies to in its last
    ''' field.
    ''' </summary>
    Private _fileCount As Integer = 0
    Private _currentFile As String

    ''' <summary>
    ''' One entry per scored check, each "num,result,score,errMsg", appended by addScoreHistory and
    ''' scanned backwards by execScore.
    ''' </summary>
    Private _ScoreHistory() As String

    Private _StrScore() As String
    Private num As String
    Private errMsg As String
    Private thisScore As String
    Private compare As String
    Private objIndex As String
    Private objType As String
    Private objData As String
    Private propertyName As String
    Private _outputStr As String
    ''' <summary>
    ''' _Score holds the points earned; _eScore holds the total of every scored check's points,
    ''' whether passed or not.
    ''' </summary>
    Private _Score As Integer = 0
    Private _eScore As Integer = 0
    Private _Log As StreamWriter

    Private sFile() As String
    Private sFilecopy() As String

    Public ReadOnly Property Score() As Integer
        Get
            Return _Score
        End Get
    End Property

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

    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal value As String)
            _ansFile = value
        End Set
    End Property

    Public Property sPptxFile() As String
        Get
            Return _sPptxFile
        End Get
        Set(ByVal value As String)
            ' Changing the student file starts a new grading run, so earned points, total points,
            ' report text and history are all cleared here.
            _Score = 0
            _eScore = 0
            _outputStr = ""

            If _ScoreHistory IsNot Nothing Then
                _ScoreHistory = Nothing
            End If
            _sPptxFile = value


        End Set
    End Property

    Public Property aPptxFile() As String
        Get
            Return _aPptxFile
        End Get
        Set(ByVal value As String)
            _aPptxFile = value
        End Set
    End Property

    Public Property sPptxPath() As String
        Get
            Return _sPptxPath
        End Get
        Set(ByVal value As String)
            _sPptxPath = value
        End Set
    End Property

    Public Property aPptxPath() As String
        Get
            Return _aPptxPath
        End Get
        Set(ByVal value As String)
            _aPptxPath = value
        End Set
    End Property

    Public Sub StartPowerPoint12()
        ' Reuses an already started PowerPoint instance so repeated runs don't launch a second
        ' application.
        If _pt Is Nothing Then
            _pt = New Microsoft.Office.Interop.PowerPoint.Application
            _pt.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
        End If
    End Sub


    Private prop_name As New List(Of String)(New String() {"AlternativeText"})
    Private prop_value As New List(Of String)(New String() {"描述:"})
    Private check_once As Boolean = True
    ''' <summary>
    ''' Reads the property named in propertyName from o by late binding; for a property listed in
    ''' prop_name, the matching prop_value prefix is removed, e.g. an AlternativeText of "描述: 圖表"
    ''' gives "圖表".
    ''' </summary>
    Public Function get_value(ByVal o As Object) As String
        Dim s_value As String = ""
        Dim s_temp_value As String
        If prop_name.Count = 1 Then
            If propertyName = prop_name.Item(0).ToString Then
                If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                    s_value = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value.Item(0).ToString, "").Trim
                Else
                    s_value = ""
                End If
            Else
                If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                    s_value = CallByName(o, propertyName, CallType.Get).ToString.Trim
                Else
                    s_value = ""
                End If
            End If
        ElseIf prop_name.Count = 0 Then
            s_value = CallByName(o, propertyName, CallType.Get).ToString.Trim

        ElseIf prop_name.Count > 1 Then
            s_temp_value = ""
            For i As Integer = 0 To prop_name.Count - 1
                If propertyName = prop_name.Item(i).ToString Then
                    If s_temp_value = "" Then
                        If Not CallByName(o, propertyName, CallType.Get) Is Nothing Then
                            s_temp_value = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value.Item(i).ToString, "").Trim

                            ' With check_once set, the first matching name decides the value and
                            ' later list entries are not applied.
                            If check_once Then
                                s_value = s_temp_value
                                Exit For
                            End If

                        End If
                    Else
                        ' A later entry with the same property name strips its own prefix from the
                        ' value already read instead of reading again.
                        s_temp_value = s_temp_value.Replace(prop_value.Item(i).ToString, "").Trim
                    End If
                End If
            Next
            s_value = s_temp_value
        End If

        Return s_value
    End Function

    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            ' A new slot is added only when the last one is filled, so an empty last slot is
            ' reused; e.g. after two calls the array has length 2.
            If _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
                ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
            End If
        End If

        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg
    End Sub

    Public Sub closePresentations()
        Dim i As Integer = 0
        i = _pt.Presentations.Count
        ' Closes from the highest index down, because closing a presentation shifts the indexes of
        ' those after it.
        While i >= 1
            _pt.Presentations(i).Close()
            i += -1
        End While
    End Sub


    Public Sub DecodeOpenFile()
        Dim file() As String
        Dim dfile() As String
        Dim stuFile() As String

        ' Replace leaves the commas in place, so dfile below has exactly as many entries as file
        ' and dfile(i) pairs with file(i).
        _dPptxFile = _aPptxFile.Replace(".ppt_", ".xxxx")
        _dPptxPath = AnsPath

        If _aPptxPath.EndsWith("\") = False Then
            _aPptxPath = _aPptxPath & "\"
        End If

        file = _aPptxFile.Split(","c)
        dfile = _dPptxFile.Split(","c)
        stuFile = _sPptxFile.Split(","c)

        _fileCount = file.Length
        If _fileCount = 1 Then
            _currentFile = stuFile(0)
        End If

        ' The target folder is deleted with all contents and recreated, so files from an earlier
        ' run never remain.
        If My.Computer.FileSystem.DirectoryExists(AnsFilePath) Then
            My.Computer.FileSystem.DeleteDirectory(AnsFilePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        If My.Computer.FileSystem.DirectoryExists(AnsFilePath) = False Then
            My.Computer.FileSystem.CreateDirectory(AnsFilePath)
        End If

        For i As Integer = 0 To file.Length() - 1
            ' Each answer file is passed to DecodeAnswer with a destination inside AnsFilePath,
            ' and that destination is what PowerPoint opens.
            DecodeAnswer(_aPptxPath & file(i), AnsFilePath & "\" & dfile(i))
            _pt.Presentations.Open(AnsFilePath & "\" & dfile(i))
        Next
    End Sub


    Public Sub execScore()
        Dim line As String
        Dim str_encode As String
        Dim seed As Int32
        Dim x As Int32
        Dim slider_length As Double
        Dim value As Double
        Dim [cObj] As Object
        Dim cObj1 As Object
        Dim getResult As Boolean
        Dim idx As Integer = 0

        StartPowerPoint12()
        DecodeOpenFile()
        ' The Finally below closes both the reader and the log, and it also runs when Exit Sub
        ' leaves the Try early.
        Dim rs As New StreamReader(_ansFile)
        Dim _currentPath As String = System.Windows.Forms.Application.StartupPath
        _Log = New StreamWriter(_currentPath & "\" & log_DebugLog)
        Try

        sFile = _sPptxFile.Split(","c)
        sFilecopy = _sPptxFile.Split(","c)

        Dim obj As String

        '交換檔案
        For idx = 0 To sFile.Length - 1
            If System.IO.File.Exists(_sPptxPath & "\" & sFile(idx)) Then

                ' The copy keeps the original name with the extension swapped, e.g. "a.pptx"
                ' becomes "a.abcd", and overwrites an earlier copy.
                sFilecopy(idx) = sFilecopy(idx).Replace(".pptx", ".abcd")
                sFilecopy(idx) = sFilecopy(idx).Replace(".pptm", ".abcd")
                System.IO.File.Copy(_sPptxPath & "\" & sFile(idx), _sPptxPath & "\" & sFilecopy(idx), True)
                _pt.Presentations.Open(_sPptxPath & "\" & sFile(idx))

            Else
                ' If any student file is missing, the active presentation is closed, its file
                ' deleted when it is the decoded answer copy (no student file opened yet), and
                ' scoring stops with no score added.
                obj = _pt.ActivePresentation.FullName
                _pt.ActivePresentation.Close()
                If System.IO.File.Exists(obj) And idx = 0 Then
                    System.IO.File.Delete(obj)
                End If
                If IsSingleScore = "N" Then
                    System.Windows.Forms.MessageBox.Show("學生做答檔不存在，請儲存正確檔名，再繼續評分。")
                End If

                _outputStr = _
                "找不到" & sFile(idx) & "檔案，無法評分"
                Exit Sub
            End If

        Next

        Dim pcnt As Integer
        Dim ovc As Integer
        idx = 0
        Do
            line = rs.ReadLine
            If idx = 0 Then
                ' The first key line is decoded with a fixed seed and holds two comma-separated
                ' integers: pcnt, which derives the key for later lines, and ovc, which sizes the
                ' progress bar.
                seed = 123
                str_encode = decodeChar(line, seed)
                pcnt = Convert.ToInt32(str_encode.Substring(0, str_encode.IndexOf(",")))
                ovc = Convert.ToInt32(str_encode.Substring(str_encode.IndexOf(",") + 1))
                eProgress.Show()

                If IsSingleScore = "CCU" Then
                    eProgress.Label1.Text = "檔案處理中，請稍候.."
                Else
                    eProgress.Label1.Text = "目前正在評 " & Module2.目前作答題號
                End If

                System.Windows.Forms.Application.DoEvents()
                _pt.WindowState = PpWindowState.ppWindowMinimized
                ' Each check moves the bar by Maximum/(ovc+1); e.g. Maximum 100 and ovc 4 give
                ' steps of 20, so idx 3 shows 60 and idx 5 or more is capped at 100.
                slider_length = eProgress.pg.Maximum / (ovc + 1)
            ElseIf idx > 1 Then
                If (idx) * slider_length >= eProgress.pg.Maximum Then

                    eProgress.pg.Value = eProgress.pg.Maximum.ToString
                Else
                    eProgress.pg.Value = ((idx) * slider_length)

                End If
                eProgress.Focus()

                ' Later lines are decoded with pcnt reduced modulo 32768; e.g. pcnt 40000 gives
                ' the key 7232.
                x = CInt(pcnt Mod 32768)
                If line = "" Or line Is Nothing Then
                    Exit Do
                End If
                str_encode = decodeChar(line, x)
                ' Fields by position: 0 message, 1 question number, 2 points, 3 compare code, 4
                ' object index, 5 object type, 6 object data, 7 property name, 8 the numeric value
                ' for codes 2 and 8, and the last field the file name when several files are
                ' graded.
                _StrScore = str_encode.Split("|"c)

                errMsg = _StrScore(0)
                num = "第" & _StrScore(1).Trim & "題:"
                thisScore = _StrScore(2).Trim
                compare = _StrScore(3).Trim
                objIndex = _StrScore(4).Trim
                objType = _StrScore(5).Trim
                objData = _StrScore(6).Trim
                propertyName = getPropertyName(_StrScore(7).Trim)

                If _fileCount > 1 Then
                    _currentFile = _StrScore(_StrScore.Length - 1)
                End If

                ' A message starting with an apostrophe marks a heading line, which is neither
                ' checked nor recorded.
                If errMsg.Substring(0, 1) <> "'" Then      '非標題

                    getResult = False
                    If compare = "1" Then
                        [cObj] = getObject(1)
                        cObj1 = getObject(2)
                        getResult = Compare1([cObj], cObj1)
                    ElseIf compare = "2" Or compare = "8" Then
                        [cObj] = getObject(1)
                        cObj1 = getObject(2)
                        value = Convert.ToDouble(_StrScore(8).Trim)
                        getResult = Compare2([cObj], cObj1, value)
                    ElseIf compare = "3" Then
                        [cObj] = getObject(2)
                        getResult = Compare3([cObj])
                    ElseIf compare = "4" Then
                        getResult = Compare4(objIndex, objType)
                    ElseIf compare = "5" Then
                        getResult = Compare5(objType)

                    ElseIf compare = "6" Then
                        [cObj] = getObject(1)
                        cObj1 = getObject(2)
                        getResult = Compare6([cObj], cObj1)

                    ElseIf compare = "7" Then
                        ' Codes 7 and 9 take objType as a file name and compare the file of that
                        ' name in the answer folder with the one in the student folder.
                        Dim AnsFileStr As String = _aPptxPath & "\" & objType
                        Dim Dec1FileStr As String = _sPptxPath & "\" & objType

                        getResult = Compare7(AnsFileStr, Dec1FileStr)

                    ElseIf compare = "9" Then

                        Dim AnsFileStr As String = _aPptxPath & "\" & objType
                        Dim Dec1FileStr As String = _sPptxPath & "\" & objType

                        getResult = Compare9(AnsFileStr, Dec1FileStr)

                    ElseIf compare = "10" Then  '檢查可能會viod的shape是否存在
                        [cObj] = getObject(2)
                        ' Code 10 passes only when getObject(2) finds nothing; a found object
                        ' fails the check and its text, name or type is logged.
                        If Not [cObj] Is Nothing Then

                            getResult = False
                            Try
                                If [cObj].GetType.ToString.ToLower = "textrange" Then
                                    _Log.WriteLine(num & objType & "error,因為找到" & [cObj].Text.ToString)
                                Else
                                    _Log.WriteLine(num & objType & "error,因為找到" & [cObj].Name.ToString)
                                End If
                            Catch ex As Exception
                                _Log.WriteLine(num & objType & "error,因為找到" & [cObj].GetType.ToString)
                            End Try
                        Else
                            getResult = True
                            _Log.WriteLine(num & objType & ".設定正確")
                        End If
                    End If

                    addScoreHistory(num, getResult.ToString)
                    ' Every checked line adds its points to the total, even when the check fails.
                    _eScore += Convert.ToInt32(thisScore)

                    Dim Appenged As Boolean = False

                    ' A passing check with points is blocked when any zero-point check just before
                    ' it failed, e.g. history "第2題:,False,0,msgA" followed by a passing "第3題:"
                    ' worth 3 gives no points and reports msgA.
                    If getResult = True And Convert.ToInt32(thisScore) > 0 Then
                        Appenged = True
                        If _ScoreHistory.Length > 1 Then
                            ' The walk starts at the entry before the current one and stops at the
                            ' first entry that carries points, so only the run of zero-point
                            ' checks directly before this one is examined.
                            For ahcnt As Integer = (_ScoreHistory.Length - 2) To 0 Step -1  'ubound(_scoreHistory)應該會改變
                                Dim str_arr() As String
                                str_arr = _ScoreHistory(ahcnt).Split(","c)
                                If str_arr(2) = "0" Then
                                    If str_arr(1).ToLower = "false" Then
                                        errMsg = str_arr(3)
                                        Appenged = False
                                        Exit For
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' Zero-point checks never add a report line; they only influence the next
                    ' scored check through the scan above.
                    If Appenged = True And Convert.ToInt32(thisScore) > 0 Then
                        _Score += Convert.ToInt32(thisScore)
                        _outputStr = _outputStr & num & "設定正確，得" & thisScore & "分" & vbCrLf
                    ElseIf Appenged = False And Convert.ToInt32(thisScore) > 0 Then
                        _outputStr = _outputStr & num & errMsg & vbCrLf
                    End If

                End If

            End If
            idx += 1
        Loop While (line IsNot Nothing)
        eProgress.pg.Value = eProgress.pg.Maximum
        Finally
        ' Closing the log flushes what was written to the debug log during this run.
        _Log.Close()
        rs.Close()
        End Try
    End Sub

End Class
