' Grades a student's Excel workbooks against answer workbooks, driven by an encoded answer-script
' file that execScore reads line by line. The caller sets the path and file-name properties and
' ansFile, then calls execScore. execScore starts Excel once through StartExcel12 and lets
' DecodeOpenFile decode and open every answer workbook. It then opens the student workbooks and
' evaluates one scoring record per script line. Each record is dispatched to a Compare routine by
' its compare code, and the outcome is logged in _ScoreHistory, which decides whether the line's
' points count. Score, eScore and outputStr hold the totals and feedback until sXlsxFile is set
' again, which resets them and closes every open workbook.
Imports Excel = Microsoft.Office.Interop.Excel


Partial Public Class ExcelScore
    Public _ex As Excel.Application
    Private _sXlsxFile, _sXlsxPath, _aXlsxFile, _aXlsxPath As String
    Private _dXlsxFile, _dXlsxPath As String
    Private _ansFile As String
    ''' <summary>
    ''' _ScoreHistory holds one "num,result,score" string per graded line, in script order;
    ''' _StrScore holds the "|"-separated fields of the record being graded.
    ''' </summary>
    Private _ScoreHistory(), _StrScore() As String
    Private _fileCount As Integer = 0
    Private _currentFile As String
    Private num, errMsg As String
    Private thisScore As String
    Private compare As String
    Private sheetType As String
    Private sheetName As String
    Private propertyName As String
    Private objectStr, cellAddress As String
    Private _outputStr As String
    Private _Score As Integer = 0
    Private _eScore As Double = 0
    Private _eType As Integer = 0
    Private _Log As IO.StreamWriter
    Private sFile() As String
    Private sFilecopy() As String
    Private oRange As Object
    ''' <summary>
    ''' prop_name and prop_value are index-aligned: get_value strips prop_value(i) from the text of
    ''' the property named prop_name(i).
    ''' </summary>
    Private prop_name As New List(Of String)(New String() {"AlternativeText"})
    Private prop_value As New List(Of String)(New String() {"描述:"})
    ''' <summary>
    ''' With more than one entry in prop_name, True makes get_value return after the first matching
    ''' name instead of also stripping the later values.
    ''' </summary>
    Private check_once As Boolean = True

    ''' <summary>
    ''' Reads the property named by the current propertyName from o through late binding and returns
    ''' its text trimmed, or "" when the property is Nothing. When the name is listed in prop_name,
    ''' the matching prop_value text is also removed; for example, an AlternativeText of "描述: 圖表"
    ''' gives "圖表".
    ''' </summary>
    Public Function get_value(ByVal o As Object) As String
        Dim retVal As String = ""
        Dim require_value As String
        If prop_name.Count = 1 Then
            If propertyName = prop_name(0).ToString Then
                If CallByName(o, propertyName, CallType.Get) IsNot Nothing Then
                    retVal = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value(0).ToString, "").Trim()
                Else
                    retVal = ""
                End If
            Else
                If CallByName(o, propertyName, CallType.Get) IsNot Nothing Then
                    retVal = CallByName(o, propertyName, CallType.Get).ToString.Trim()
                Else
                    retVal = ""
                End If
            End If
        Else
            If prop_name.Count = 0 Then
                If CallByName(o, propertyName, CallType.Get) IsNot Nothing Then
                    retVal = CallByName(o, propertyName, CallType.Get).ToString.Trim()
                Else
                    retVal = ""
                End If
            ElseIf prop_name.Count > 1 Then
                require_value = ""
                ' Only the first matching name reads the property; any later match strips its own
                ' prop_value from the text already read.
                For i = 0 To prop_name.Count - 1
                    If propertyName = prop_name(i).ToString Then
                        If require_value = "" Then
                            require_value = CallByName(o, propertyName, CallType.Get).ToString.Replace(prop_value(i).ToString, "").Trim()
                            If check_once Then
                                Return require_value
                            End If

                        Else
                            require_value = require_value.Replace(prop_value(i).ToString, "").Trim()
                        End If

                    End If
                Next
                retVal = require_value
            Else
                'do nothing
            End If
        End If
        Return retVal

    End Function
    ''' <summary>
    ''' The comma lists in _aXlsxFile and _sXlsxFile must have the same number of entries in the
    ''' same order, because sFile, dFile and oFile are indexed together. Each decoded copy takes its
    ''' answer file's name with ".xls_" replaced by ".xxxx".
    ''' </summary>
    Public Sub DecodeOpenFile()
        _dXlsxFile = _aXlsxFile.Replace(".xls_", ".xxxx")
        _dXlsxPath = AnsPath
        ' Adds a trailing backslash so that the path can be concatenated directly with each file
        ' name in the loop below.
        If _aXlsxPath.EndsWith("\") = False Then
            _aXlsxPath = _aXlsxPath + "\"
        End If
        Dim sFile() = _aXlsxFile.Split(",")
        Dim dFile() = _dXlsxFile.Split(",")
        Dim oFile() = _sXlsxFile.Split(",")

        ' _fileCount decides how execScore picks the target file: with one file it is fixed here,
        ' and with several files every record names its own file in field 9.
        _fileCount = sFile.Length
        If _fileCount = 1 Then
            _currentFile = oFile(0)
        End If
        ' Deletes and recreates the output directory so that decoded copies from an earlier run
        ' cannot be opened by mistake.
        If My.Computer.FileSystem.DirectoryExists(AnsFilePath) Then
            My.Computer.FileSystem.DeleteDirectory(AnsFilePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        If My.Computer.FileSystem.DirectoryExists(AnsFilePath) = False Then
            My.Computer.FileSystem.CreateDirectory(AnsFilePath)
        End If
        For i = 0 To sFile.Length - 1
            DecodeAnswer(_aXlsxPath + sFile(i), AnsFilePath + "\" + dFile(i))
            _ex.Workbooks.Open(AnsFilePath + "\" + dFile(i))
        Next
    End Sub
    Public Property aXlsxPath() As String
        Get
            Return _aXlsxPath
        End Get
        Set(value As String)
            _aXlsxPath = value
        End Set
    End Property

    Public Property sXlsxPath() As String
        Get
            Return _sXlsxPath
        End Get
        Set(value As String)
            _sXlsxPath = value
        End Set
    End Property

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
    ''' <summary>
    ''' Setting the student file list starts a new grading run: the totals, the feedback text and
    ''' the history are cleared, and all workbooks in the running Excel are closed.
    ''' </summary>
    Public Property sXlsxFile() As String
        Get
            Return _sXlsxFile
        End Get
        Set(value As String)
            _Score = 0
            _eScore = 0
            _outputStr = ""

            If _ex IsNot Nothing Then
                closeWorkbook()
            End If
            If _ScoreHistory IsNot Nothing Then
                _ScoreHistory = Nothing
            End If
            _sXlsxFile = value
        End Set
    End Property
    Public Property aXlsxFile() As String
        Get
            Return _aXlsxFile
        End Get
        Set(value As String)
            _aXlsxFile = value
        End Set
    End Property
    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(value As String)
            _ansFile = value
        End Set
    End Property
    Public Property eType() As String
        Get
            Return _eType
        End Get
        Set(value As String)
            _eType = value
        End Set
    End Property

    ''' <summary>
    ''' Creates Excel only once and reuses it across runs. Turning off DisplayAlerts keeps the
    ''' opens, closes and overwrites from stopping on dialog prompts.
    ''' </summary>
    Public Sub StartExcel12()
        If _ex Is Nothing Then
            _ex = New Excel.ApplicationClass()
            _ex.DisplayAlerts = False
        End If
    End Sub
    ''' <summary>
    ''' Reuses the last slot when it is empty and otherwise grows the array by one. The thisScore
    ''' field must already hold the current line's score. The entry is later split on ",", so num
    ''' and res must not contain commas.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            If _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
                ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
            End If

        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num + "," + res + "," + thisScore

    End Sub
    ''' <summary>
    ''' Excel must be started before DecodeOpenFile runs, because that method opens the decoded
    ''' answer workbooks in _ex. The student workbooks are opened afterwards.
    ''' </summary>
    Public Sub execScore()
        Dim result As Boolean
        Dim sr As IO.StreamReader
        Dim line As String
        Dim i As Integer = 0
        Dim t1 As Integer
        Dim t2 As String
        Dim outstr As String
        Dim icount, iStep As Double

        StartExcel12()
        DecodeOpenFile()
        sr = New IO.StreamReader(_ansFile)
        Dim folder As String = System.Windows.Forms.Application.StartupPath
        _Log = New IO.StreamWriter(folder + "\" + log_DebugLog)


        Me.sFile = _sXlsxFile.Split(",")
        Me.sFilecopy = _sXlsxFile.Split(",")
        ' Each student file is first copied beside itself with its extension replaced by ".abcd",
        ' overwriting any earlier copy, and is then opened. The name must contain a dot, because
        ' the extension is located with LastIndexOf(".").
        For x = 0 To Me.sFile.Length - 1
            If IO.File.Exists(_sXlsxPath + "\" + sFile(x)) Then
                Dim y As String = Me.sFilecopy(x).Substring(Me.sFilecopy(x).LastIndexOf("."))
                Me.sFilecopy(x) = Me.sFilecopy(x).Replace(y, ".abcd")
                IO.File.Copy(_sXlsxPath + "\" + sFile(x), _sXlsxPath + "\" + Me.sFilecopy(x), True)
                _ex.Workbooks.Open(_sXlsxPath + "\" + sFile(x))
            Else
                If IsSingleScore = "N" Then
                    MessageBox.Show("學生做答檔不存在，請儲存正確檔名，再繼續評分。")
                End If
                ' One missing student file ends the run before any line is graded. Score stays 0,
                ' outputStr names the missing file, and any workbooks already opened stay open
                ' until the next sXlsxFile assignment.
                _outputStr = "找不到" + Me.sFile(x) + "檔案，無法評分"
                sr.Close()
                _Log.Close()
                Return
            End If
        Next

        i = 0
        Do
            line = sr.ReadLine()
            ' The first script line is a header decoded with a fixed key. It gives icount, from
            ' which the per-record key is derived, and a step count used to size the progress bar.
            If i = 0 Then
                t1 = 123
                t2 = decodeChar(line, t1)
                icount = Convert.ToInt32(t2.Substring(0, t2.IndexOf(",")))
                iStep = Convert.ToInt32(t2.Substring(t2.IndexOf(",") + 1))
                eProgress.Show()
                If IsSingleScore = "CCU1" Then
                    eProgress.Label1.Text = "檔案處理中，請稍候.."
                Else
                    eProgress.Label1.Text = "目前正在評 " + 目前作答題號
                End If

                Application.DoEvents()
                ' iStep becomes the progress increment per line. For example, with a bar Maximum
                ' of 100 and a header step of 9, iStep = 100 / 10 = 10.
                iStep = eProgress.pg.Maximum / (iStep + 1)

            ElseIf i > 1 Then
                Application.DoEvents()
                If i * iStep >= eProgress.pg.Maximum Then
                    eProgress.pg.Value = eProgress.pg.Maximum.ToString
                Else
                    eProgress.pg.Value = i * iStep
                End If
                Application.DoEvents()
                Application.DoEvents()
                eProgress.Focus()
                Application.DoEvents()
                ' The key is the same for every record because icount comes from the header. For
                ' example, an icount of 40000 gives 40000 Mod 32768 = 7232.
                t1 = icount Mod 32768

                ' A blank or missing line ends grading, so records after an empty line are never
                ' read.
                If line = "" Or line Is Nothing Then
                    Exit Do
                End If

                outstr = decodeChar(line, t1)
                _StrScore = outstr.Split("|")


                errMsg = _StrScore(0) '錯誤訊息
                num = "第" + _StrScore(1).Trim() + "題:" '題號
                eProgress.Label1.Text = "目前正在評 " + num
                thisScore = _StrScore(2).Trim()  '配分
                compare = _StrScore(3).Trim() '比對方式
                sheetType = _StrScore(4).Trim() '活頁簿或工作表
                sheetName = _StrScore(5).Trim() '工作表名稱
                ' Field 7 supplies the object and field 6 the address, which is the reverse of
                ' their order in the assignments above.
                objectStr = _StrScore(7).Trim() 'object string,如工作表,行,列
                cellAddress = _StrScore(6).Trim() '儲存格位階,如B1:C1,A1-D5                 
                propertyName = getPropertyName(_StrScore(8).Trim())


                If _fileCount > 1 Then
                    _currentFile = _StrScore(9).Trim()

                End If
                ' A record whose message starts with an apostrophe is skipped entirely: no history
                ' entry, no eScore and no output. The jump still lands before i is incremented.
                If errMsg.Substring(0, 1) = "'" Then
                    GoTo NextLine
                End If
                ' Codes 1 and 8 share Compare1 and differ only in its third argument. Cell objects
                ' take ":" ranges counted by getCells. Other objects take numeric "first-last"
                ' ranges such as "2-5", which give indices 2 to 5.
                If compare = "1" Or compare = "8" Then

                    If objectStr.StartsWith("儲存格") Then
                        Dim vIn, vOut As Object
                        Dim rs As Boolean
                        If cellAddress.IndexOf(":") = -1 Then
                            vIn = getObject(1, 0)
                            vOut = getObject(2, 0)
                            If compare = "1" Then
                                result = Compare1(vIn, vOut, False)
                            End If
                            If compare = "8" Then
                                result = Compare1(vIn, vOut, True)
                            End If

                        Else
                            Dim cell As Integer = getCells(cellAddress)

                            ' A range passes only when every position passes, and the loop stops
                            ' at the first failure. Index 0 is used for a single cell or object.
                            For j = 1 To cell

                                vIn = getObject(1, j)

                                vOut = getObject(2, j)

                                If compare = "1" Then
                                    rs = Compare1(vIn, vOut, False)
                                End If

                                If compare = "8" Then
                                    rs = Compare1(vIn, vOut, True)

                                End If

                                result = rs
                                If rs = False Then
                                    result = False
                                    Exit For
                                End If
                            Next
                        End If

                    Else
                        If cellAddress.IndexOf("-") = -1 Then
                            Dim vIn, vOut As Object
                            vIn = getObject(1, 0)
                            vOut = getObject(2, 0)
                            result = Compare1(vIn, vOut, False)
                        Else
                            Dim firstNo = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                            Dim lastNo = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))

                            For j = firstNo To lastNo
                                Dim vIn, vOut As Object
                                vIn = getObject(1, j)
                                vOut = getObject(2, j)
                                Dim rs = Compare1(vIn, vOut, False)
                                result = rs
                                If rs = False Then
                                    result = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                ElseIf compare = "2" Then
                    '檢查最後一個參數
                    Dim isOriginal As Boolean = False
                    ' The last field of the record, whatever its position, switches Compare2 to
                    ' comparing against the original value.
                    If _StrScore(_StrScore.Length - 1) = "比對原始值" Then
                        isOriginal = True
                    End If
                    If cellAddress.IndexOf(":") = -1 Then
                        Dim vIn, vOut As Object
                        vIn = getObject(1, 0)
                        vOut = getObject(2, 0)
                        result = Compare2(vIn, vOut, isOriginal)
                    Else
                        Dim cell As Integer = getCells(cellAddress)

                        For j = 1 To cell
                            Dim r As Boolean
                            Dim vIn, vOut As Object

                            vIn = getObject(1, j)
                            vOut = getObject(2, j)
                            r = Compare2(vIn, vOut, isOriginal)
                            result = r
                            If r = False Then
                                result = False
                                Exit For
                            End If
                        Next
                    End If

                ElseIf compare = "3" Then
                    result = Compare3()

                ElseIf compare = "4" Then
                    If cellAddress.IndexOf("-") = -1 Then
                        Dim vIn, vOut As Object
                        vIn = getObject(1, 0)
                        vOut = getObject(2, 0)
                        result = Compare4(vIn, vOut)
                    Else
                        Dim firstNo = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                        Dim lastNo = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))

                        For j = firstNo To lastNo
                            Dim vIn, vOut As Object
                            vIn = getObject(1, j)
                            vOut = getObject(2, j)
                            result = Compare4(vIn, vOut)
                            If result = False Then
                                result = False
                                Exit For
                            End If
                        Next
                    End If

                ElseIf compare = "5" Then
                    Dim vIn, vOut As Object

                    vIn = getObject(1, 0)
                    vOut = getObject(2, 0)
                    result = Compare5(vIn, vOut)

                ElseIf compare = "6" Then
                    Dim vIn As Object

                    vIn = getObject(1, 0)
                    result = Compare6(vIn)

                ElseIf compare = "7" Then
                    Dim vOut As Object
                    If cellAddress.IndexOf(":") = -1 Then
                        vOut = getObject(2, 0)
                        ' Compare7 receives the shared oRange field together with each value
                        ' obtained from getObject.
                        result = Compare7(vOut, oRange)
                    Else
                        Dim cell As Integer = getCells(cellAddress)

                        For j = 1 To cell
                            Dim r As Boolean

                            vOut = getObject(2, j)
                            r = Compare7(vOut, oRange)
                            result = r
                            If r = False Then
                                result = False
                                Exit For
                            End If
                        Next
                    End If

                ElseIf compare = "9" Then
                    Dim vOut As Object

                    vOut = getObject(2, 0)
                    result = Compare9(vOut)

                ElseIf compare = "10" Then
                    result = Compare10()

                ElseIf compare = "11" Then
                    Dim vIn, vOut As Object
                    vIn = getObject(1, 0)
                    vOut = getObject(2, 0)
                    result = Compare11(vIn, vOut)

                End If

                ' The history entry is added before the check below, so the backward scan starts
                ' at the entry just before the current line.
                Me.addScoreHistory(num, result.ToString)

                ' eScore adds every graded line's points whether or not the line passed, so it is
                ' the maximum attainable score.
                _eScore += Convert.ToDouble(thisScore)

                Dim tresult As Boolean = False

                ' Lines worth 0 points act as prerequisites for the next scored line. The scan
                ' walks back over consecutive zero-score entries and stops at the first scored
                ' one. For example, with history "第1題:,True,0", "第2題:,False,0" and then the
                ' current "第3題:,True,5", the entry for question 2 fails, so question 3 earns
                ' nothing.
                If result = True And Convert.ToDouble(thisScore) > 0 Then
                    tresult = True
                    If _ScoreHistory.Length > 1 Then
                        For j = _ScoreHistory.Length - 2 To 0 Step -1
                            Dim _strtmp() As String = _ScoreHistory(j).Split(",")
                            If _strtmp(2) = "0" Then
                                If _strtmp(1).ToLower = "false" Then
                                    tresult = False
                                    Exit For
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Only lines worth more than 0 points add to the feedback: a pass adds a points
                ' line, and a failure adds the record's own error message.
                If tresult = True And Convert.ToDouble(thisScore) > 0 Then
                    _Score += Convert.ToDouble(thisScore)
                    _outputStr = _outputStr + num + "設定正確，得" + thisScore + "分" + vbCr + vbLf
                ElseIf ((tresult = False) And (Convert.ToDouble(thisScore) > 0)) Then
                    _outputStr = _outputStr + num + errMsg + vbCr + vbLf
                End If
NextLine:
            End If

            i = i + 1
        Loop While line IsNot Nothing

        sr.Close()
        _Log.Close()
    End Sub

    ''' <summary>
    ''' Returns how many cells a ":" range covers. Each side is split into column letters and row
    ''' digits by trimming trailing digits, and negative spans are made positive.
    ''' </summary>
    Public Function getCells(ByVal src As String) As Integer
        Dim v1 As Integer = Nothing
        Dim ii() As String = src.Split(":")
        ' The letters before the row number are the column, one or more of them. Example:
        ' "B1:C3" gives 2 columns × 3 rows = 6, "A1:A5" gives 5 and "Z1:AB2" gives 3 × 2 = 6.
        Dim t1 As String = ii(0).TrimEnd("0123456789".ToCharArray)
        Dim t2 As String = ii(1).TrimEnd("0123456789".ToCharArray)

        If t1 = t2 Then
            v1 = Convert.ToInt32(ii(1).Substring(t2.Length)) - Convert.ToInt32(ii(0).Substring(t1.Length)) + 1
        Else
            Dim span1, span2 As Integer
            ' The column span is the difference between the values colNum returns for the two
            ' letter groups, plus one.
            span1 = BrameTo.CSFEXCEL2016.colNum(t2) - BrameTo.CSFEXCEL2016.colNum(t1) + 1
            If span1 < 0 Then
                span1 = 0 - span1
            End If
            span2 = Convert.ToInt32(ii(1).Substring(t2.Length)) - Convert.ToInt32(ii(0).Substring(t1.Length)) + 1
            If span2 < 0 Then
                span2 = 0 - span2
            End If
            v1 = span1 * span2
        End If
        If v1 < 0 Then v1 = 0 - v1
        Return v1
    End Function
    Public Sub closeWorkbook()
        Dim i As Integer = 0
        ' Closes from the last index down, because each Close removes a workbook from the
        ' collection and would shift the indices of a forward loop. Passing False discards unsaved
        ' changes.
        For i = _ex.Workbooks.Count To 1 Step -1
            _ex.Workbooks(i).Close(False)
        Next i
    End Sub

End Class
