' Grades a student's PowerPoint work against encoded answer files by driving PowerPoint through
' COM automation. The caller first sets the student and answer folders, the comma-separated file
' lists, the answer-key path and AppPath, then calls execScore. execScore starts PowerPoint,
' decodes and opens the answer files, then copies and opens each student file. It then walks the
' answer-key records, and each record's comparison code picks a CompareN routine. Results go into
' a score history that decides whether a scored item pays out, and they feed Score, eScore and
' outputStr; setting sPptxFile resets these totals, so it must be set before each run.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic
Imports System
Imports BELVIFEN2016_rsa


Partial Public Class CSFPPT2016
    ''' <summary>
    ''' A single PowerPoint instance, created lazily by StartPowerPoint12 and reused across runs;
    ''' the presentation indices used in grading depend on the order files are opened into it:
    ''' answer files first, then student files.
    ''' </summary>
    Private _pt As Microsoft.Office.Interop.PowerPoint.Application
    Private _sPptxPath As String
    Private _sPptxFile As String
    Private _aPptxFile As String
    Private _aPptxPath As String
    Private _dPptxFile As String
    Private _dPptxPath As String
    Private _delFile As String
    Private _ansFile As String
    ''' <summary>
    ''' Number of answer files in the comma-separated list; when it is above 1, each answer record
    ''' names its target file in its last field.
    ''' </summary>
    Private _fileCount As Int32 = 0
    Private _currentFile As String
    ''' <summary>
    ''' One entry per graded record, formatted as "number,True/False,points,error text"; execScore
    ''' reads back fields 1 and 2 to decide whether a scored item pays.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' The current answer record split on "|": 0 error-text id, 1 question number, 2 points, 3
    ''' comparison code, 4 page, 5 object type, 6 expected value, then optional 7 property and 8
    ''' tolerance.
    ''' </summary>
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
    Private _Score As Integer = 0
    Private _eScore As Integer = 0
    Private _Log As System.IO.StreamWriter
    ''' <summary>
    ''' Student file names and the names of their renamed copies, matched by position.
    ''' </summary>
    Private sFile() As String
    Private sFilecopy() As String
    Private _tag_file As String = ""
    Public AnsPath As String = ""
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    Public msg_dt As System.Data.DataTable = Nothing
    Public ISReplaceANSContent As Boolean = False
    Public progress As System.Windows.Forms.ProgressBar
    Public examin_number As String = ""
    ReadOnly Property Score As Integer
        Get
            Return _Score
        End Get
    End Property

    ''' <summary>
    ''' Points available across all graded records, whether earned or not.
    ''' </summary>
    ReadOnly Property eScore As Integer
        Get
            Return _eScore
        End Get
    End Property

    ReadOnly Property outputStr As String
        Get
            Return _outputStr
        End Get
    End Property
    Property delFile As String
        Get
            Return _delFile
        End Get
        Set(value As String)
            _delFile = value
        End Set
    End Property

    Property ansFile As String
        Get
            Return _ansFile
        End Get
        Set(value As String)
            _ansFile = value
        End Set
    End Property

    Property sPptxFile As String
        Get
            Return _sPptxFile
        End Get
        Set(ByVal Value As String)
            ' Assigning a new student file resets the totals and the history, so this must be set
            ' before execScore for each run; delFile is not cleared here and keeps accumulating.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            With _pt
                If Not _ScoreHistory Is Nothing Then
                    _ScoreHistory = Nothing
                End If
            End With
            _sPptxFile = Value
        End Set
    End Property

    Property aPptxFile As String
        Get
            Return _aPptxFile
        End Get
        Set(ByVal Value As String)
            _aPptxFile = Value
        End Set
    End Property

    Property sPptxPath As String
        Get
            Return _sPptxPath
        End Get
        Set(ByVal Value As String)
            _sPptxPath = Value
        End Set
    End Property

    Property aPptxPath As String
        Get
            Return _aPptxPath
        End Get
        Set(ByVal Value As String)
            _aPptxPath = Value
        End Set
    End Property

    Sub StartPowerPoint12()
        ' PowerPoint is created only once; later calls keep the existing instance and its open
        ' presentations.
        If _pt Is Nothing Then
            _pt = New Microsoft.Office.Interop.PowerPoint.Application
            _pt.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
        End If
    End Sub

    Sub addScoreHistory(num As String, res As String)
        ' The array grows only when its last slot is filled, so the new entry always lands in the
        ' final slot. The entry takes thisScore and errMsg from the fields, so the caller must set
        ' them first.
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            'Redim Preserve keeps your array intact while resizing
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg
    End Sub

    Public Sub closePresentations()
        Dim i As Int32 = 0
        Try
            If _pt.Presentations.Count > 0 Then
                i = _pt.Presentations.Count
                ' Closes from the highest index down, because closing a presentation renumbers the
                ' ones after it; any COM error, including _pt not yet started, is swallowed.
                While i >= 1
                    _pt.Presentations.Item(i).Close()
                    i -= 1
                End While
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Decode answer file sub
    Sub DecodeOpenFile()
        Dim s_array() As String
        Dim d_array() As String
        Dim a_array() As String

        Dim i As Int32
        'Decode answer file
        _dPptxFile = _aPptxFile.Replace(".ppt_", ".xxxx")
        ' Decoded names are the answer names with their marker extensions swapped; the list stays
        ' comma-separated, so positions still match a_array.
        _dPptxFile = _dPptxFile.Replace(".thm_", ".thmx")
        _dPptxFile = _dPptxFile.Replace(".pot_", ".potx")

        ' AnsFilePath keeps the folder without the trailing backslash added next; the decoded
        ' files are written there.
        AnsFilePath = _aPptxPath

        If Not _aPptxPath.EndsWith("\") Then _aPptxPath &= "\"
        'Decode File
        a_array = _aPptxFile.Split(",")
        d_array = _dPptxFile.Split(",")
        s_array = _sPptxFile.Split(",")

        _fileCount = a_array.Length

        ' With a single file, every record is graded against the first student file; otherwise
        ' execScore takes the file name from each record.
        If _fileCount = 1 Then _currentFile = s_array(0)

        For i = 0 To a_array.Length - 1
            ' Each answer file is decoded by utility.DecodeAnswer and the returned path is opened
            ' with a window, so answer presentations take the lowest indices, in list order.
            _tag_file = utility.DecodeAnswer(_aPptxPath & "\" & a_array(i), AnsFilePath & "\" & d_array(i))
            _pt.Presentations.Open(_tag_file, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Next
    End Sub

    Public Sub execScore()
        Dim isCorrect As Boolean
        Dim s As String
        Dim i As Int32 = 0
        StartPowerPoint12()
        DecodeOpenFile()

        ' The reader only signals the end of the data; the record contents come from anw_class by
        ' position.
        Dim sr As New System.IO.StreamReader(_ansFile)
        'Open Log file
        _Log = New System.IO.StreamWriter(AppPath & "\" & utility.log_DebugLog, True)
        _Log.WriteLine("本次評分題號：POWERPOINT 2016 第 " & Me.examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

        sFile = _sPptxFile.Split(",")
        sFilecopy = _sPptxFile.Split(",")
        Dim set_num As Int32 = -1

        Dim anw_class As New BELVIFEN2016_rsa.anw
        anw_class.SrcFile = _ansFile
        Dim ans_data As String = ""

        '**** 判斷是否所有檔案存在 ****
        For i = 0 To sFile.Length - 1
            ' Every student file must exist; a missing one aborts the run after the available
            ' points are totalled.
            If System.IO.File.Exists(_sPptxPath & "\" & sFile(i)) Then
                'Copy file
                sFilecopy(i) = sFilecopy(i).Replace(".pptx", ".abcd")
                sFilecopy(i) = sFilecopy(i).Replace(".pptm", ".abcd")
                sFilecopy(i) = sFilecopy(i).Replace(".potx", ".abce")
                sFilecopy(i) = sFilecopy(i).Replace(".thmx", ".abcf")

                set_num = utility.set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                System.IO.File.Copy(_sPptxPath & "\" & sFile(i), _sPptxPath & "\" & sFilecopy(i), True)
                _pt.Presentations.Open(_sPptxPath & "\" & sFile(i), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                _delFile &= "," & sFilecopy(i)
                utility.set_data("開啟學生做答檔", "開啟成功", set_num, False, msg_dt)
            Else
                ' Builds the missing file's name inside the folder of the active presentation,
                ' then closes that presentation and deletes a same-named file there if one exists.
                Dim fs As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_pt.ActivePresentation.FullName), sFile(i))
                utility.set_data("開啟學生做答檔", "開啟失敗", set_num, False, msg_dt)
                _pt.ActivePresentation.Close()
                If System.IO.File.Exists(fs) Then
                    System.IO.File.Delete(fs)
                End If
                _outputStr = sFile(i) & " is not found"

                ' Sums the points of every record into eScore, so the full possible score is still
                ' reported while Score stays 0; any failure while reading ends the totalling
                ' silently.
                i = 0
                Try
                    Do
                        s = sr.ReadLine
                        i += 1
                        If progress IsNot Nothing Then
                            progress.Value = i
                        End If
                        If (s = "") Or s Is Nothing Then Exit Do
                        ans_data = anw_class.get_ans_data(i)
                        If ans_data Is Nothing OrElse ans_data = "" Then Exit Do
                        _StrScore = ans_data.Split("|")
                        i += anw_class.lines
                        thisScore = _StrScore(2).Trim    '配分
                        _eScore += Convert.ToInt32(thisScore)
                    Loop Until s Is Nothing
                Catch ex As Exception

                End Try
                _Log.Close()
                sr.Close()
                Exit Sub

            End If
        Next i
        ' Reached only when every student file opened; i now counts answer-key positions for
        ' get_ans_data and the progress bar.
        i = 0
        'open answer file
        If Not progress Is Nothing Then
            progress.Maximum = utility.GetTotalLines(_ansFile)
            progress.Value = 0
        End If


        Do
            '* 讀取每一行資料
            s = sr.ReadLine
            i += 1
            If Not progress Is Nothing Then
                progress.Value = i
            End If
            '* 檢查資料結尾
            If (s = "") Or s Is Nothing Then Exit Do
            '* 取得某行資料
            ans_data = anw_class.get_ans_data(i)
            ' get_ans_data is fetched at the running position i; an empty result ends grading even
            ' if the reader still has lines.
            If ans_data Is Nothing OrElse ans_data = "" Then Exit Do
            _StrScore = ans_data.Split("|")
            ' i advances by anw_class.lines, so the next fetch starts further on than one line
            ' past this record.
            i += anw_class.lines
            If ans_data.IndexOf("|") <> -1 Then
                Try
                    ' Any failure to minimize the window is ignored.
                    _pt.WindowState = PpWindowState.ppWindowMinimized
                Catch ex As Exception

                End Try
                ' In the error template, <1> is replaced by field 5 and <2> by field 7; with fewer
                ' than eight fields the second replacement throws and <2> is left in the text.
                errMsg = utility.get_err_txt(CInt(_StrScore(0)))
                errMsg = errMsg.Replace("<1>", _StrScore(5))

                Try
                    errMsg = errMsg.Replace("<2>", _StrScore(7))
                Catch ex As Exception
                End Try


                ' When enabled, page and type fields of at least eight characters that start with
                ' "PP" in any case are rewritten through fnRenScorePoint using the exam number.
                If Me.ISReplaceANSContent = True Then
                    If Len(_StrScore(4)) >= 8 AndAlso _StrScore(4).Substring(0, 2).ToUpper = "PP" Then
                        _StrScore(4) = fnRenScorePoint(_StrScore(4), Me.examin_number)
                    End If

                    If Len(_StrScore(5)) >= 8 AndAlso _StrScore(5).Substring(0, 2).ToUpper = "PP" Then
                        _StrScore(5) = fnRenScorePoint(_StrScore(5), Me.examin_number)
                    End If
                End If

                num = "第" & _StrScore(1).Trim & "題:"
                set_num = utility.set_data("評分" & num, "評分中", 0, True, msg_dt)
                thisScore = _StrScore(2).Trim    '配分
                compare = _StrScore(3).Trim  '評分比對項目
                objIndex = _StrScore(4).Trim '物件所在頁次
                objType = _StrScore(5).Trim '物件類別
                objData = _StrScore(6).Trim '物件實際數值

                ' Records with only seven fields get an empty property name.
                propertyName = getPropertyName(If(_StrScore.Length > 7, _StrScore(7), "").Trim)

                If _fileCount > 1 Then
                    _currentFile = _StrScore(_StrScore.Length - 1)
                End If
                ' Records whose error text starts with an apostrophe are skipped entirely: no
                ' comparison, no history entry and no points added to eScore.
                If errMsg.Substring(0, 1) <> "'" Then
                    isCorrect = False
                    ' Comparison codes not listed leave isCorrect False. Codes 1 and 12 pick
                    ' answer and student presentations through get_ppt_index, while 3, 10 and 11
                    ' look only at presentation 2.
                    Select Case compare
                        Case "1"
                            Dim obj As Object = getObject(get_ppt_index(1))
                            Dim obj1 As Object = getObject(get_ppt_index(2))
                            isCorrect = Compare1(obj, obj1)
                        Case "12"   '背景填案不比較
                            Dim obj As Object = getObject(get_ppt_index(3))
                            Dim obj1 As Object = getObject(get_ppt_index(4))
                            isCorrect = Compare1(obj, obj1)
                        Case "3"
                            Dim obj As Object = getObject(2)
                            isCorrect = Compare3(obj)
                        Case "2", "8"
                            Dim obj As Object = getObject(get_ppt_index(1))
                            Dim obj1 As Object = getObject(get_ppt_index(2))
                            ' Codes 2 and 8 need a numeric tolerance in field 8; a value that is
                            ' not numeric throws out of execScore.
                            Dim diff As Double = Convert.ToDouble(_StrScore(8).Trim) '容許誤差值
                            isCorrect = Compare2(obj, obj1, diff)
                        Case "4"
                            ' Code 4 is graded only when exactly two presentations are open;
                            ' otherwise it counts as wrong.
                            If _pt.Presentations.Count = 2 Then isCorrect = Compare4(objIndex, objType)
                        Case "5"
                            isCorrect = Compare5(objType)
                        Case "6"
                            Dim obj As Object = getObject(1)
                            Dim obj1 As Object = getObject(2)
                            isCorrect = Compare6(obj, obj1)
                        Case "7"
                            ' Codes 7 and 9 compare the file of the same name in the answer folder
                            ' and in the student folder.
                            Dim file1 As String = _aPptxPath & "\" & objType
                            Dim file2 As String = _sPptxPath & "\" & objType
                            isCorrect = Compare7(file1, file2)
                        Case "9"
                            Dim file1 As String = _aPptxPath & "\" & objType
                            Dim file2 As String = _sPptxPath & "\" & objType
                            isCorrect = Compare9(file1, file2)
                        Case "10"
                            Dim obj As Object = getObject(2)
                            ' Code 10 is correct only when the object is absent from presentation
                            ' 2, and it logs the name of the object found when it is present.
                            If obj Is Nothing = False Then
                                isCorrect = False
                                _Log.WriteLine(num & objType & "error,because " & obj.Name.ToString & " is found.")
                            Else
                                isCorrect = True
                                _Log.WriteLine(num & objType & ".is correct.")
                            End If
                        Case "11"
                            isCorrect = Compare11(2, _StrScore(8).Trim)
                        Case "13"
                            isCorrect = Compare13()
                        Case "14"
                            isCorrect = Compare14()
                        Case "15"
                            Dim obj As Object = getObject(1)
                            Dim obj1 As Object = getObject(2)
                            isCorrect = Compare15(obj, obj1)
                    End Select
                    utility.set_data("評分第" & num & "題", "評分完成", set_num, False, msg_dt)
                    addScoreHistory(num, isCorrect.ToString) '記錄評分過程，以逗號分隔：題號,true/false,評分,如果是false的錯誤訊息
                    _eScore += Convert.ToInt32(thisScore) '應該要拿到的總分
                    Dim result As Boolean = False
                    ' A scored item pays only if every zero-point item recorded since the previous
                    ' scored item was correct. Example: with history q1 (0 pts, True), q2 (0 pts,
                    ' False), q3 (5 pts, True), the walk back hits q2's False, so q3 earns
                    ' nothing. If q2 were True, the walk would reach q1, find it True, and q3
                    ' would pay.
                    If isCorrect = True And Convert.ToInt32(thisScore) > 0 Then
                        result = True '要給分之前，先看看是否已經有別的給分過了
                        If _ScoreHistory.Length > 1 Then
                            For k As Int32 = _ScoreHistory.Length - 2 To 0 Step -1
                                Dim temp As [String]() = _ScoreHistory(k).Split(",")
                                If temp(2) <> "0" Then
                                    Exit For
                                Else
                                    If temp(1).ToLower = "false" Then
                                        result = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Zero-point items add no output line; scored items add the success text from
                    ' utility.get_txt(6, points) or the filled error text.
                    If result = True And Convert.ToInt32(thisScore) > 0 Then
                        _Score += Convert.ToInt32(thisScore)
                        _outputStr += num & utility.get_txt(6, thisScore) & vbCrLf
                    ElseIf result = False And Convert.ToInt32(thisScore) > 0 Then
                        _outputStr += num & errMsg & vbCrLf
                    End If

                End If
            End If
        Loop Until s Is Nothing
        _Log.Close()
        sr.Close()
    End Sub

    Function get_ppt_index(ByVal ptype As Integer) As Integer
        ' With exactly two presentations, one answer and one student, ptype is used as is.
        ' Otherwise, with two answer files opened before two student files, ptype 1 and 2 map to
        ' answer 1 and student 1 (indices 1 and 3), and ptype 3 and 4 map to answer 2 and student
        ' 2 (2 and 4). Any other ptype returns 0.
        If _pt.Presentations.Count = 2 Then
            get_ppt_index = ptype
        Else
            If ptype = 1 Then
                get_ppt_index = 1
            ElseIf ptype = 2 Then
                get_ppt_index = 3
            ElseIf ptype = 3 Then
                get_ppt_index = 2
            ElseIf ptype = 4 Then
                get_ppt_index = 4
            End If
        End If

    End Function
End Class
