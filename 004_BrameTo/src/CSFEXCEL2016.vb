' Grades a student's Excel 2016 workbooks against decoded answer workbooks, driven by an answer
' file with one record per checked item. Callers set the file and path properties and then call
' execScore. Setting sXlsxFile first clears the previous scores and history and closes workbooks.
' execScore starts Excel and opens the decoded answer workbooks through DecodeOpenFile. It then
' opens each student workbook and walks the answer records, choosing a comparison routine by each
' record's compare code. Each outcome goes into a score history, where zero-point records gate the
' next scored record; totals are left in Score, eScore and outputStr.
Imports Microsoft.Office.Interop
Imports belvifen2016_rsa
Imports System.IO
Imports System.Data.OleDb
Imports System.Data
Imports System.Drawing.Printing
Imports System.Windows.Forms
Partial Public Class CSFEXCEL2016
    ''' <summary>
    ''' Single Excel instance created by StartExcel12 and reused, so answer and student workbooks
    ''' are all opened in the same application.
    ''' </summary>
    Public _ex As Excel.Application
    Private _sXlsxFile As String
    Private _sXlsxPath As String
    ''' <summary>
    ''' Comma-separated encoded answer workbook names; their count becomes _fileCount.
    ''' </summary>
    Private _aXlsxFile As String
    Private _aXlsxPath As String
    Private _dXlsxFile As String
    Private _dXlsxPath As String
    Private _ansFile As String
    ''' <summary>
    ''' One "number,result,points" entry per graded record, in answer-file order, read back in
    ''' execScore to apply zero-point prerequisites.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' Fields of the current answer record after splitting on "|": 0 error code, 1 item number, 2
    ''' points, 3 compare code, 4 sheet type, 5 sheet name, 6 cell address, 7 object, 8 property, 9
    ''' file name or flag.
    ''' </summary>
    Private _StrScore() As String
    ''' <summary>
    ''' With 1, every record targets the first student file; with more, each record names its file
    ''' in field 9.
    ''' </summary>
    Private _fileCount As Integer = 0

    Private _currentFile As String
    Private num As String
    Private errMsg As String
    Private thisScore As String
    Private compare As String
    Private sheetType As String
    Private sheetName As String
    Private propertyName As String
    Private objectStr As String
    Private cellAddress As String
    Private _outputStr As String
    ''' <summary>
    ''' Points earned so far; _eScore holds the sum of points of every record that was graded, i.e.
    ''' the possible total.
    ''' </summary>
    Private _Score As Double = 0
    Private _eScore As Double = 0
    Private _eType As Integer = 0
    ''' <summary>
    ''' Opened in append mode on each execScore run and closed on both exit paths.
    ''' </summary>
    Private _Log As StreamWriter
    Private sFile() As String
    ''' <summary>
    ''' Parallel to sFile, holding the names of the backup copies made before opening.
    ''' </summary>
    Private sFilecopy() As String

    ''' <summary>
    ''' Passed unchanged to Compare7 as the range that compare code 7 checks values against.
    ''' </summary>
    Private oRange As Object
    Private _tag_file As String = ""
    Public AnsPath As String = ""
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    ''' <summary>
    ''' Status rows are written into this table through utility.set_data as each file is opened and
    ''' each item graded.
    ''' </summary>
    Public msg_dt As DataTable = Nothing
    Public progress As ProgressBar
    Public examin_number As String = ""
#Region "openfile"

    ''' <summary>
    ''' Turns each encoded name into its decoded name by replacing ".xls_" with ".xxxx" (for example
    ''' "q1.xls_" becomes "q1.xxxx"), decodes it with utility.DecodeAnswer and opens the returned
    ''' path in _ex, so StartExcel12 must run first. Both lists come from the same string, so their
    ''' indexes always match.
    ''' </summary>
    Public Sub DecodeOpenFile()

        _dXlsxFile = _aXlsxFile.Replace(".xls_", ".xxxx")
        _dXlsxPath = AnsPath
        ' AnsFilePath takes the answer folder before a trailing backslash is appended, and decoded
        ' files are written into that folder.
        AnsFilePath = _aXlsxPath
        If Not _aXlsxPath.EndsWith("\") Then
            _aXlsxPath += "\"
        End If
        Dim aXlsxFile() As String = _aXlsxFile.Split(",")
        Dim dXlsxFile() As String = _dXlsxFile.Split(",")
        Dim sXlsxFile() As String = _sXlsxFile.Split(",")
        _fileCount = aXlsxFile.Length
        ' With one answer workbook the current student file is fixed here; otherwise execScore
        ' sets it per record from field 9.
        If _fileCount = 1 Then
            _currentFile = sXlsxFile(0)
        End If

        For i As Integer = 0 To aXlsxFile.Length - 1
            _tag_file = utility.DecodeAnswer(_aXlsxPath & "\" & aXlsxFile(i), AnsFilePath & "\" & dXlsxFile(i))

            _ex.Workbooks.Open(_tag_file)
        Next

    End Sub

    Public Property aXlsxPath() As String
        Get
            Return _aXlsxPath
        End Get
        Set(ByVal value As String)
            _aXlsxPath = value
        End Set
    End Property

    Public Property sXlsxPath() As String
        Get
            Return _sXlsxPath
        End Get
        Set(ByVal value As String)
            _sXlsxPath = value
        End Set
    End Property

    Public ReadOnly Property Score() As Double
        Get
            Return _Score
        End Get
    End Property

    ''' <summary>
    ''' The Double total is converted to Integer on return, so a fractional total is rounded.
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

    ''' <summary>
    ''' Assigning a new student file list starts a fresh run; the score history is cleared only
    ''' here, so skipping this between runs would keep old entries.
    ''' </summary>
    Public Property sXlsxFile() As String

        Get
            Return _sXlsxFile
        End Get
        Set(ByVal value As String)
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If Not _ex Is Nothing Then closeWorkbook()

            If Not _ScoreHistory Is Nothing Then _ScoreHistory = Nothing
            _sXlsxFile = value
        End Set

    End Property

    Public Property aXlsxFile() As String
        Get
            Return _aXlsxFile
        End Get
        Set(ByVal value As String)
            _aXlsxFile = value
        End Set
    End Property

    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal value As String)
            _ansFile = value
        End Set

    End Property

    ''' <summary>
    ''' Backed by an Integer, so the assigned text must convert to a number.
    ''' </summary>
    Public Property eType() As String
        Get
            Return _eType
        End Get
        Set(ByVal value As String)
            _eType = value
        End Set
    End Property

    ''' <summary>
    ''' Alerts are switched off so that opening and closing workbooks does not halt on Excel
    ''' dialogs; an existing instance is kept.
    ''' </summary>
    Public Sub StartExcel12()

        If _ex Is Nothing Then
            _ex = New Excel.Application
            _ex.DisplayAlerts = False
        End If
    End Sub


    ''' <summary>
    ''' The first call creates a one-slot array; later calls grow it by one only when the last slot
    ''' is filled. Points come from the thisScore field, so it must already hold the current
    ''' record's points, e.g. ("第3題:", "True") with thisScore "2" stores "第3題:,True,2".
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim Preserve _ScoreHistory(0)

        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore
    End Sub


    ''' <summary>
    ''' Runs a full grading pass. It opens the answer and student workbooks, then reads each answer
    ''' record, compares, records the result and accumulates earned and possible points. If a
    ''' student file is missing, it only totals the possible points and returns, so Score stays 0
    ''' while eScore still shows the full total.
    ''' </summary>
    Public Sub execScore()

        '開啟Excel檔案
        StartExcel12()

        DecodeOpenFile()

        '開啟答案檔
        Dim sr As StreamReader = New StreamReader(_ansFile)
        Dim line As String
        Dim s As Integer = 0

        '開啟log檔
        _Log = New StreamWriter(AppPath & "\" & utility.log_DebugLog, True)
        _Log.WriteLine("本次評分題號：EXCEL 2016 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))

        sFile = _sXlsxFile.Split(",")
        sFilecopy = _sXlsxFile.Split(",")

        '檢查檔案
        Dim methodIndex = -1
        ' Decoder over the same answer file; records are fetched by position with get_ans_data.
        Dim rsa As New belvifen2016_rsa.anw
        rsa.SrcFile = _ansFile
        Dim ans_value As String = ""
        For s = 0 To sFile.Length - 1
            If System.IO.File.Exists(_sXlsxPath & "\" & sFile(s)) Then
                ' The extension runs from the last dot, e.g. "a1.xlsx" gives ".xlsx", so the
                ' backup is named "a1.abcd" in the same folder.
                Dim fext = sFilecopy(s).Substring(sFilecopy(s).LastIndexOf("."))
                sFilecopy(s) = sFilecopy(s).Replace(fext, ".abcd")
                methodIndex = utility.set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                ' The backup overwrites any earlier copy, and it is made before Excel opens the
                ' original.
                System.IO.File.Copy(_sXlsxPath & "\" & sFile(s), _sXlsxPath & "\" & sFilecopy(s), True)
                _ex.Workbooks.Open(_sXlsxPath & "\" & sFile(s))
                utility.set_data("開啟學生做答檔", "開啟成功", methodIndex, False, msg_dt)
            Else
                utility.set_data("開啟學生做答檔", "開啟失敗", methodIndex, False, msg_dt)
                ' The remaining steps of this branch total the possible points without grading
                ' anything.
                _outputStr = utility.get_txt(2, sFile(s))

                ' s is reused as the record position; the method returns at the end of this
                ' branch, so the file loop does not resume.
                s = 0
                If Not progress Is Nothing Then progress.Maximum = utility.GetTotalLines(_ansFile)
                ' Any failure while totalling is swallowed, leaving whatever total was reached.
                Try

                    '關閉答案檔
                    Do
                        line = sr.ReadLine()
                        s += 1

                        If Not progress Is Nothing Then
                            progress.Value = s

                        End If
                        '讀取檔案最後行數
                        If line = "" Or line Is Nothing Then Exit Do


                        ans_value = rsa.get_ans_data(s)
                        If ans_value Is Nothing OrElse ans_value = "" Then
                            Exit Do
                        End If

                        _StrScore = ans_value.Split("|")
                        s = s + rsa.lines
                        ' Points are in field 2, and every record here adds to the total,
                        ' including those the main loop skips.
                        thisScore = _StrScore(2).Trim  '配分
                        _eScore += Convert.ToDouble(thisScore)
                    Loop While Not line Is Nothing
                Catch ex As Exception

                End Try
                _Log.Close()
                sr.Close()

                Return
            End If

        Next

        s = 0
        If Not progress Is Nothing Then
            progress.Maximum = utility.GetTotalLines(_ansFile)
            progress.Value = 0
        End If
        ' Each pass reads one line only to detect a blank line or the end of the file. The record
        ' at position s is then fetched from the decoder, and s moves on by rsa.lines more.
        Do
            line = sr.ReadLine()
            s += 1
            If Not progress Is Nothing Then
                progress.Value = s

            End If
            '讀取檔案最後行數
            If line = "" Or line Is Nothing Then Exit Do


            ans_value = rsa.get_ans_data(s)
            If ans_value Is Nothing OrElse ans_value = "" Then
                Exit Do
            End If
            s = s + rsa.lines


            ' Records without "|" are neither graded nor counted in the possible total.
            If ans_value.IndexOf("|") <> -1 Then

                _StrScore = ans_value.Split("|")

                '讀取答案檔各個資料
                errMsg = utility.get_err_txt(_StrScore(0))   '錯誤訊息
                ' Placeholders in the error text take the sheet name (<1>) and the object (<2>).
                errMsg = errMsg.Replace("<1>", _StrScore(5))
                errMsg = errMsg.Replace("<2>", _StrScore(7))
                num = "第" + _StrScore(1).Trim + "題:"

                methodIndex = utility.set_data("評分" + num, "評分中", 0, True, msg_dt)
                thisScore = _StrScore(2).Trim  '配分
                compare = _StrScore(3).Trim '比較
                sheetType = _StrScore(4).Trim  'sheet
                sheetName = _StrScore(5).Trim  'sheet 名
                objectStr = _StrScore(7).Trim '' object
                cellAddress = _StrScore(6).Trim  '單元格
                propertyName = getPropertyName(_StrScore(8).Trim)   '屬性
                ' Field 9 picks the target workbook only when several answer workbooks were
                ' opened.
                If _fileCount > 1 Then
                    _currentFile = _StrScore(9).Trim   'xlsx但案
                End If

                Dim myAnswer As Object
                Dim flag As Boolean
                Dim sacnFlag As Boolean   'for 若答案在範圍內最後flag 為最後一個結果
                ' Records whose error text starts with an apostrophe, or is empty so that
                ' Substring throws, are skipped entirely: no history entry and no points. Continue
                ' Do goes straight to the Loop While test.
                Try
                    If errMsg.Substring(0, 1) = "'" Then Continue Do
                Catch e As Exception
                    Continue Do
                End Try
                '<condition id="1">答案完全相同(單一答案)</condition>
                If compare = "1" Or compare = "8" Then

                    If objectStr.StartsWith("cell") Then
                        If cellAddress.IndexOf(":") = -1 Or _StrScore(_StrScore.Length - 1) = "All" Then
                            Dim oAnswer = getObject(1, 0)
                            Dim tAnswer = getObject(2, 0)
                            If compare = "1" Then flag = Compare1(oAnswer, tAnswer, False)
                            If compare = "8" Then flag = Compare1(oAnswer, tAnswer, True)
                        Else
                            For i As Integer = 1 To getCells(cellAddress)
                                Dim oAnswer = getObject(1, i)
                                Dim tAnswer = getObject(2, i)
                                If compare = "1" Then sacnFlag = Compare1(oAnswer, tAnswer, False)
                                If compare = "8" Then sacnFlag = Compare1(oAnswer, tAnswer, True)
                                flag = sacnFlag
                                If sacnFlag = False Then
                                    flag = False
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' For non-cell objects a "first-last" index range such as "2-4" compares
                        ' items 2, 3 and 4 and stops on the first false.
                        If cellAddress.IndexOf("-") = -1 Then
                            Dim oAnswer As Object
                            Dim tAnswer As Object
                            oAnswer = getObject(1, 0)
                            tAnswer = getObject(2, 0)
                            flag = Compare1(oAnswer, tAnswer, False)
                        Else
                            Dim i1 As Integer
                            Dim i2 As Integer
                            Dim oAnswer As Object
                            Dim tAnswer As Object
                            i1 = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                            i2 = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))
                            For i As Integer = i1 To i2
                                oAnswer = getObject(1, i)
                                tAnswer = getObject(2, i)
                                flag = Compare1(oAnswer, tAnswer, False)
                                If flag = False Then
                                    flag = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    '???'<condition id="2">答案有出現在清單</condition> open
                ElseIf compare = "2" Then
                    ' The last field can set only one of the two flags: "compare_origion" turns
                    ' comparison against the original on, and "Not" turns IfCheck off.
                    Dim compare_origion As Boolean = False
                    Dim IfCheck As Boolean = True
                    If _StrScore(_StrScore.Length - 1) = "compare_origion" Then
                        compare_origion = True
                    End If
                    If _StrScore(_StrScore.Length - 1) = "Not" Then
                        IfCheck = False
                    End If

                    If cellAddress.IndexOf(":") = -1 Then
                        Dim oAnswer As Object
                        Dim tAnswer As Object
                        oAnswer = getObject(1, 0)
                        tAnswer = getObject(2, 0)
                        flag = Compare2(oAnswer, tAnswer, compare_origion, IfCheck)
                    Else
                        For i As Integer = 1 To getCells(cellAddress)
                            Dim oAnswer As Object
                            Dim tAnswer As Object
                            oAnswer = getObject(1, i)
                            tAnswer = getObject(2, i)
                            flag = Compare2(oAnswer, tAnswer, compare_origion, IfCheck)
                            If flag = False Then
                                flag = False
                                Exit For
                            End If
                        Next
                    End If
                    '－－－－part 2

                ElseIf compare = "15" Then
                    ' Code 15 reads the same flags and iterates like code 2, but compares with
                    ' Compare15.
                    Dim compare_origion As Boolean = False
                    Dim IfCheck As Boolean = True
                    If _StrScore(_StrScore.Length - 1) = "compare_origion" Then
                        compare_origion = True
                    End If
                    If _StrScore(_StrScore.Length - 1) = "Not" Then
                        IfCheck = False
                    End If

                    If cellAddress.IndexOf(":") = -1 Then
                        Dim oAnswer As Object
                        Dim tAnswer As Object
                        oAnswer = getObject(1, 0)
                        tAnswer = getObject(2, 0)
                        flag = Compare15(oAnswer, tAnswer, compare_origion, IfCheck)
                    Else
                        For i As Integer = 1 To getCells(cellAddress)
                            Dim oAnswer As Object
                            Dim tAnswer As Object
                            oAnswer = getObject(1, i)
                            tAnswer = getObject(2, i)
                            flag = Compare15(oAnswer, tAnswer, compare_origion, IfCheck)
                            If flag = False Then
                                flag = False
                                Exit For
                            End If
                        Next
                    End If
                    '－－－－part 2 end

                ElseIf compare = "3" Then    '3 open
                    flag = Compare3()

                    '<condition id="4">答案沒有在清單</condition>
                ElseIf compare = "4" Then
                    ' Unlike codes 2, 7 and 15, code 4 takes its range in the "first-last" dash
                    ' form.
                    If cellAddress.IndexOf("-") = -1 Then
                        Dim oAnswer As Object
                        Dim tAnswer As Object
                        oAnswer = getObject(1, 0)
                        tAnswer = getObject(2, 0)
                        flag = Compare4(oAnswer, tAnswer)
                    Else
                        Dim i1 As String
                        Dim i2 As Integer
                        Dim oAnswer As Object
                        Dim tAnswer As Object
                        i1 = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                        i2 = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))
                        For i As Integer = i1 To i2
                            oAnswer = getObject(1, i)
                            tAnswer = getObject(2, i)
                            flag = Compare4(oAnswer, tAnswer)
                            If flag = False Then
                                flag = False
                                Exit For
                            End If
                        Next
                    End If

                    '<condition id="5">答案對應清單</condition>
                ElseIf compare = "5" Then    '5 open
                    Dim oAnswer As Object
                    Dim tAnswer As Object
                    oAnswer = getObject(1, 0)
                    tAnswer = getObject(2, 0)
                    flag = Compare5(oAnswer, tAnswer)

                    '<condition id="6">答案不是數字</condition>
                ElseIf compare = "6" Then
                    Dim oAnswer As Object
                    oAnswer = getObject(1, 0)
                    ' Field 9, also read as the file name when several workbooks are graded,
                    ' selects the negated form of the check when it equals "Not".
                    If _StrScore(9) = "Not" Then
                        flag = Compare6(oAnswer, False)
                    Else
                        flag = Compare6(oAnswer, True)
                    End If
                    '<condition id="7">答案在範圍內</condition>
                ElseIf compare = "7" Then
                    ' Code 7 reads only source 2 values and tests each against oRange, failing on
                    ' the first value outside it.
                    If cellAddress.IndexOf(":") = -1 Then
                        Dim oAnswer As Object
                        oAnswer = getObject(2, 0)
                        flag = Compare7(oAnswer, oRange)
                    Else
                        Dim scanFlag As Boolean
                        For i As Integer = 1 To getCells(cellAddress)
                            Dim oAnswer As Object
                            oAnswer = getObject(2, i)
                            scanFlag = Compare7(oAnswer, oRange)
                            flag = scanFlag
                            If scanFlag = False Then
                                flag = False
                                Exit For
                            End If
                        Next
                    End If
                ElseIf compare = "9" Then : Dim oAnswer As Object
                    oAnswer = getObject(2, 0)
                    flag = Compare9(oAnswer)
                ElseIf compare = "10" Then
                    flag = Compare10()
                ElseIf compare = "11" Then
                    Dim oAnswer As Object
                    Dim tAnswer As Object
                    oAnswer = getObject(1, 0)
                    tAnswer = getObject(2, 0)
                    flag = Compare11(oAnswer, tAnswer)

                ElseIf compare = "12" Then
                    Dim oAnswer As Object
                    Dim tAnswer As Object
                    oAnswer = getObject(1, 0)
                    tAnswer = getObject(2, 0)
                    flag = Compare12(oAnswer, tAnswer)
                ElseIf compare = "13" Then
                    Dim oAnswer As Object
                    Dim tAnswer As Object
                    oAnswer = getObject(1, 0)
                    tAnswer = getObject(2, 0)
                    flag = Compare13(oAnswer, tAnswer)

                ElseIf compare = "14" Then
                    Dim oAnswer As Object
                    Dim tAnswer As Object
                    oAnswer = getObject(1, 0)
                    tAnswer = getObject(2, 0)
                    flag = Compare14(oAnswer, tAnswer)
                ElseIf compare = "16" Then


                    ' Code 16 is given only the sheet name, not the fetched objects.
                    flag = Compare16(sheetName)



                End If

                utility.set_data("評分第" + num + "題", "評分完成", methodIndex, False, msg_dt)

                ' The entry is stored before the prerequisite scan, so the current record is the
                ' last entry and the scan starts at Length - 2.
                addScoreHistory(num, flag.ToString)
                ' Added to the possible total whether or not the check passed.
                _eScore += Convert.ToDouble(thisScore)  '總分


                ' A passing scored record still fails if any zero-point record directly before it
                ' failed. Scanning backward stops at the first earlier record with points.
                ' Example: history "1,True,3", "2,False,0", "3,True,2" makes item 3 fail, because
                ' entry 2 has points "0" and result False.
                Dim thisFlag As Boolean = False
                If flag And Convert.ToDouble(thisScore) > 0 Then
                    thisFlag = True
                    If _ScoreHistory.Length > 1 Then
                        For i As Integer = _ScoreHistory.Length - 2 To 0 Step -1
                            Dim ary() As String
                            ary = _ScoreHistory(i).Split(",")
                            ' Only the exact text "0" counts as a zero-point entry.
                            If ary(2) <> "0" Then Exit For
                            If ary(1).ToLower = "false" Then
                                thisFlag = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Zero-point records add nothing to Score and write nothing to outputStr; scored
                ' records add either the success text or their error text.
                If thisFlag And Convert.ToDouble(thisScore) > 0 Then

                    _Score += Convert.ToDouble(thisScore)
                    _outputStr += num + utility.get_txt(6, thisScore) + vbCrLf
                ElseIf thisFlag = False And Convert.ToDouble(thisScore) > 0 Then
                    _outputStr += num + errMsg + vbCrLf
                End If

            End If

        Loop While Not line Is Nothing

        '關閉答案檔
        sr.Close()
        ' The opened workbooks stay open after the run; they are closed when sXlsxFile is next
        ' assigned.
        _Log.Close()

    End Sub

#End Region
End Class
