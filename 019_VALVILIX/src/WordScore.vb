' Scores a student's Word documents against decoded answer documents by driving Word through COM
' and following an encoded mapping file row by row. execScore is the entry point. It starts Word,
' decodes and opens the answer files, copies and opens each student file, then reads the mapping
' file, decodes each row into columns and sends it to one of the Compare functions by the row's
' comparison code. Row values sit in shared fields, so the Compare functions and addScoreHistory
' read the current row without parameters. Results build up in Score, eScore and outputStr, and
' Close must run afterward to quit Word and delete the decoded and copied files.
Imports System.IO
Imports Microsoft.Office.Interop
Partial Public Class WordScore



    ''' <summary>
    ''' Single Word instance shared by every method; StartWord12 creates it and Close quits and
    ''' releases it.
    ''' </summary>
    Private _wd As Word.Application
    ''' <summary>
    ''' The student and answer file names may each hold several names separated by commas, and each
    ''' path is a folder that is joined to these names.
    ''' </summary>
    Private _sDocxPath As String, _sDocxFile As String, _aDocxFile As String, _aDocxPath As String
    ''' <summary>
    ''' _dDocxFile holds the decoded answer file names; _fileCount is the number of answer files and
    ''' decides whether each row picks its own target file.
    ''' </summary>
    Private _dDocxFile As String, _dDocxPath As String, _ansFile As String, _fileCount As Integer = 0, _currentFile As String
    ''' <summary>
    ''' _ScoreHistory holds one "number,result,points,message" entry per processed row; _StrScore
    ''' holds the decoded columns of the current row.
    ''' </summary>
    Private _ScoreHistory() As String, _StrScore() As String
    ''' <summary>
    ''' Current-row values are set in execScore and read by the Compare functions, their log lines
    ''' and addScoreHistory.
    ''' </summary>
    Dim num As String, errMsg As String, thisScore As String, compare As String, objGet As String, objType As String
    Dim objData As String, propertyName As String
    Private _Log As System.IO.StreamWriter, _outputStr As String
    ''' <summary>
    ''' Student file names and the matching names of their byte copies are filled in execScore and
    ''' used again by Close to delete the copies.
    ''' </summary>
    Private sFile() As String, sFilecopy() As String
    ''' <summary>
    ''' _Score adds up the points of rows judged correct; _eScore adds up the points of every row
    ''' processed, so it is the full mark of the rows actually checked.
    ''' </summary>
    Private _Score As Integer = 0, _eScore As Integer = 0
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
    Public Property sDocxFile() As String
        Get
            Return _sDocxFile
        End Get
        Set(ByVal value As String)
            ' Assigning a new student file clears the totals, the report text and the history, so
            ' scoring a second file with the same object does not carry results over.
            _Score = 0 : _eScore = 0
            _outputStr = ""
            If Not _wd Is Nothing Then
            End If
            If Not _ScoreHistory Is Nothing Then
                _ScoreHistory = Nothing
            End If
            _sDocxFile = value
        End Set
    End Property
    Public Property aDocxFile() As String
        Get
            Return _aDocxFile
        End Get
        Set(ByVal value As String)
            _aDocxFile = value
        End Set
    End Property
    Public Property sDocxPath() As String
        Get
            Return _sDocxPath
        End Get
        Set(ByVal Value As String)
            _sDocxPath = Value

        End Set
    End Property
    Public Property aDocxPath() As String
        Get
            Return _aDocxPath
        End Get
        Set(ByVal Value As String)
            _aDocxPath = Value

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
    Public Sub StartWord12()


        ' An existing instance is reused, so calling this more than once opens only one Word
        ' application.
        If _wd Is Nothing Then
            '再開一個新的
            _wd = New Microsoft.Office.Interop.Word.Application
        End If
    End Sub
    ''' <summary>
    ''' The first call makes a one-slot array; later calls grow it by one whenever the last slot
    ''' already has text, which every stored entry has because it always contains commas. The stored
    ''' points and message come from the shared thisScore and errMsg fields, so this must be called
    ''' while they still hold the current row.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num + "," + res + "," + thisScore + "," + errMsg
    End Sub

    Public Sub DecodeOpenFile()
        ' Replacing ".doc_" cannot add or remove commas, so the source and decoded name lists keep
        ' the same count and order; for example "A.doc_,B.doc_" becomes "A.xxxx,B.xxxx".
        _dDocxFile = _aDocxFile.Replace(".doc_", ".xxxx")
        ' Later paths are built as _aDocxPath plus a bare name, so the folder must end with a
        ' backslash.
        If Not _aDocxPath.EndsWith("\") Then
            _aDocxPath = _aDocxPath + "\"

        End If
        Dim sDoc() As String = _aDocxFile.Split(",")
        Dim dDoc() As String = _dDocxFile.Split(",")
        ' This local array shadows the sFile field, so only execScore fills the field.
        Dim sFile() As String = _sDocxFile.Split(",")
        _fileCount = sDoc.Length

        ' With one answer file the target file is fixed here; with several, execScore sets it row
        ' by row from the row's own file column.
        If _fileCount = 1 Then
            _currentFile = sFile(0)
        End If

        ' The output folder is removed with its contents and made again, so it holds only the
        ' files decoded in this run.
        If My.Computer.FileSystem.DirectoryExists(AnsFilePath) Then
            My.Computer.FileSystem.DeleteDirectory(AnsFilePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        If Not My.Computer.FileSystem.DirectoryExists(AnsFilePath) Then
            My.Computer.FileSystem.CreateDirectory(AnsFilePath)
        End If

        ' Needs _wd to exist already, which is why execScore calls StartWord12 first. Each answer
        ' file is decoded into the output folder and then opened in Word.
        For i = 0 To sDoc.Length - 1
            Call DecodeAnswer(_aDocxPath + sDoc(i), AnsFilePath + "\" + dDoc(i))
            _wd.Documents.Open(AnsFilePath + "\" + dDoc(i))

        Next

    End Sub
    Public Sub execScore()

        Dim strLine As String, sScore As String, score As Integer
        Dim nCols As Integer, nRows As Integer, step_f As Double
        Dim res As Boolean
        ' Word must be running before DecodeOpenFile opens the answer files, and those are opened
        ' before any student file.
        StartWord12()
        DecodeOpenFile()
        Dim objReader As New System.IO.StreamReader(_ansFile)
        Dim i As Integer = 0

        '對映表起始位置
        Dim charA As String
        Dim n As Integer
        n = 0
        charA = Application.StartupPath


        ' The debug log is written next to the executable and is closed in the Finally block
        ' together with the mapping file reader, even when scoring stops early.
        _Log = New System.IO.StreamWriter(charA + "\" + log_DebugLog)
        Try

        '找檔名
        sFile = _sDocxFile.Split(",")
        ' Each existing student file is copied beside itself under the same name with ".docx"
        ' replaced by ".abcd" and then opened; Compare4 reads the copy as plain text and Close
        ' deletes it.
        sFilecopy = _sDocxFile.Split(",")
        For n = 0 To sFile.Length - 1
            Dim bsfilecopy As Boolean = File.Exists(_sDocxPath + "\" + sFile(n))
            If bsfilecopy = True Then
                sFilecopy(n) = sFilecopy(n).Replace(".docx", ".abcd")
                File.Copy(_sDocxPath + "\" + sFile(n), _sDocxPath + "\" + sFilecopy(n), True)
                _wd.Documents.Open(_sDocxPath + "\" + sFile(n))
            Else
                ' A missing student file ends scoring at once. The active document, which is the
                ' last one opened, is closed. Its file is deleted only when it is the decoded answer
                ' copy, before any student file was opened. The reason is left in outputStr.
                Dim sFilepath As String = _wd.ActiveDocument.FullName
                CType(_wd.ActiveDocument, Word._Document).Close()
                Dim bs As Boolean = File.Exists(sFilepath)
                If bs = True And n = 0 Then
                    System.IO.File.Delete(sFilepath)
                End If

                If IsSingleScore = "N" Then
                    MessageBox.Show("學生做答檔不存在，請儲存正確檔名，再繼續評分。")
                End If

                _outputStr = "找不到" + sFile(n) + "檔案，無法評分"
                Return

            End If


        Next

        n = 0
        _wd.Visible = True
        ' Row 0 of the mapping file is a header, row 1 is read but not processed, and rows from 2
        ' on are question rows. Reading stops at the first empty line or at the end of the file.
        Do
            strLine = objReader.ReadLine()

            '這是對映表起始題號行
            If n = 0 Then
                ' The header is decoded with the fixed value 123 and yields "columns,rows". For
                ' example "7,20" gives nCols 7 and nRows 20, so each row moves the progress bar by
                ' Maximum/21.
                score = 123
                sScore = decodeChar(strLine, score)
                nCols = System.Convert.ToInt32(sScore.Substring(0, sScore.IndexOf(",")))

                nRows = System.Convert.ToInt32(sScore.Substring(sScore.IndexOf(",") + 1))
                eProgress.Show()
                If IsSingleScore = "TELDERIX1" Then
                    eProgress.Label1.Text = "檔案處理中，請稍候.."
                Else
                    eProgress.Label1.Text = "目前正在評 " + 目前作答題號
                End If
                System.Windows.Forms.Application.DoEvents()


                step_f = eProgress.pg.Maximum / (nRows + 1)
            ElseIf n > 1 Then
                System.Windows.Forms.Application.DoEvents()
                If (n * step_f >= eProgress.pg.Value) Then
                    eProgress.pg.Value = eProgress.pg.Maximum.ToString
                Else
                    eProgress.pg.Value = CInt(n * step_f)
                End If


                System.Windows.Forms.Application.DoEvents()

                System.Windows.Forms.Application.DoEvents()
                eProgress.Focus()
                System.Windows.Forms.Application.DoEvents()

                ' Question rows are decoded with a key taken from the header's column count and
                ' kept under 32768; with nCols 7 the key is 7.
                score = (CLng(nCols) Mod 32768)

                '逐行讀取對映表，進行比對
                If strLine = "" Or strLine Is Nothing Then
                    Exit Do
                End If
                sScore = decodeChar(strLine, score)

                '「題號，允許誤差值，題目，比較方式，object取得方式，object，property」
                _StrScore = sScore.Split("|")


                Debug.Print(sScore)
                '取出每個儲存格的內容
                errMsg = _StrScore(0)
                ' Columns used by position: 0 error message, 1 question number, 2 points, 3
                ' comparison code, 4 target file or mode, 5 object type or answer file, 6 object
                ' data, 7 property label, 8 tolerance for code 2, 10 tolerance for code 8.
                num = "第" & _StrScore(1).Trim & "題:"
                thisScore = _StrScore(2).Trim
                compare = _StrScore(3).Trim
                objGet = _StrScore(4).Trim
                objType = _StrScore(5).Trim
                objData = _StrScore(6).Trim

                ' The label in column 7 is turned into a Word property name here; code 7 reads the
                ' raw label again instead.
                propertyName = getPropertyName(_StrScore(7).Trim)

                ' With several files, a row's file name of the same length as the first student
                ' file but different from it takes its fifth character from that student file; for
                ' example "WPA01.docx" against "WPA02.docx" becomes "WPA02.docx".
                If _fileCount > 1 Then
                    If sFile(0).Length = objGet.Length Then
                        If sFile(0).ToString <> objGet.ToString Then
                            objGet = objGet.Substring(0, 4) + Mid(sFile(0).ToString, 5, 1) + objGet.Substring(5)
                        End If
                    End If
                    _currentFile = objGet
                End If

                ' The multi-file branch above makes objGet equal _currentFile, so this replacement
                ' takes effect only with a single answer file.
                If objGet <> _currentFile And objGet.ToUpper.IndexOf("WPA") >= 0 Then
                    objGet = sFile(0).ToString
                End If

                ' A row whose message begins with an apostrophe is skipped entirely and adds
                ' nothing to either total.
                If errMsg.Substring(0, 1) = "'" Then
                    GoTo Next_row
                End If

                If compare = "1" Then
                    ' getObject(1) and getObject(2) are called after the shared row fields above
                    ' have been set for this row.
                    Dim o1 As Object = getObject(1)
                    Dim o2 As Object = getObject(2)
                    '您所使用行距為倍數時，請將此數值除10，例：1.2倍行距=>12
                    res = Compare1(o1, o2)
                End If

                'compare=2 邊緣的各個邊
                'compare=8 邊緣的單一邊
                If compare = "2" Or compare = "8" Then
                    ' Code 2 reads its tolerance from column 8 and code 8 from column 10; both are
                    ' then checked the same way by Compare2.
                    Dim o1 As Object = getObject(1)
                    Dim o2 As Object = getObject(2)
                    Dim diss As Double
                    If compare = "2" Then
                        diss = System.Convert.ToDouble(_StrScore(8).Trim)
                    ElseIf compare = "8" Then
                        diss = System.Convert.ToDouble(_StrScore(10).Trim)
                    End If
                    res = Compare2(o1, o2, diss)
                End If

                If compare = "3" Then
                    '字串包含
                    Dim o1 As Object = getObject(1)
                    Dim o2 As Object = getObject(2)
                    res = Compare3(o1, o2, objGet)
                End If

                If compare = "4" Then
                    ' Code 4 compares raw file text and passes the target name and column 5 rather
                    ' than Word objects.
                    res = Compare4(objGet, objType)
                End If

                If compare = "6" Then
                    Dim o2 As Object = getObject(2)
                    res = Compare6(o2)
                End If

                If compare = "5" Then
                    Dim o2 As Object = getObject(2)
                    res = Compare5(o2)
                End If

                If compare = "9" Then
                    Dim o1 As Object = getObject(1)
                    Dim o2 As Object = getObject(2)
                    res = Compare9(o1, o2)
                End If

                If compare = "7" Then
                    Dim o1 As Object = getObject(1)
                    Dim o2 As Object = getObject(2)
                    ' The Information code passed to Compare7 is picked by the raw label in column
                    ' 7; a label other than these five leaves res unchanged.
                    If _StrScore(7).Trim = "頁碼" Then
                        res = Compare7(o1, o2, 1)
                    End If
                    If _StrScore(7).Trim = "結束頁碼" Then
                        res = Compare7(o1, o2, 3)
                    End If
                    If _StrScore(7).Trim = "在表格" Then
                        res = Compare7(o1, o2, 12)
                    End If
                    If _StrScore(7).Trim = "欄號" Then
                        res = Compare7(o1, o2, 17)
                    End If
                    If _StrScore(7).Trim = "列號" Then
                        res = Compare7(o1, o2, 14)
                    End If
                End If

                '記錄錯誤資訊
                addScoreHistory(num, res.ToString)

                '計算滿分=>計算實際作答題數
                _eScore = _eScore + System.Convert.ToInt32(thisScore)

                ' Rows worth 0 points act as preconditions for the next scored row, and this block
                ' decides whether a correct scored row really earns its points.
                Dim b As Boolean = False

                '如果有重複的結果存在，將之填入，能比對出對的結果就OK.
                If res And System.Convert.ToInt32(thisScore) > 0 Then
                    ' Walking back from the entry before the current one, each 0-point entry is
                    ' checked until the first entry with points. A False among them fails this row
                    ' and takes that entry's message. For example, with entries A (0, True), B (0,
                    ' False, "msg") and C (5, True), C scans B, fails and reports "msg".
                    b = True
                    If _ScoreHistory.Length > 1 Then

                        For i = _ScoreHistory.Length - 2 To 0 Step -1
                            Dim strScr() As String = _ScoreHistory(i).Split(",")
                            If strScr(2) = "0" Then
                                If strScr(1).ToLower = "false" Then
                                    errMsg = strScr(3)
                                    b = False
                                    Exit For
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If
                '記錄答對的題目為正確結果，不管之前執行成敗與否
                If b And System.Convert.ToInt32(thisScore) > 0 Then

                    ' Only rows with positive points add to the score or write a report line;
                    ' 0-point rows only record their result in the history.
                    _Score = _Score + System.Convert.ToInt32(thisScore)
                    _outputStr += num + "設定正確，得" + thisScore + "分" + vbNewLine
                ElseIf Not b And System.Convert.ToInt32(thisScore) > 0 Then
                    _outputStr += num + errMsg + vbNewLine
                End If

            End If

' Skipped rows jump here so the row counter still advances.
Next_row:
            n = n + 1
        Loop While Not (strLine Is Nothing)


        eProgress.pg.Value = eProgress.pg.Maximum

        Finally
        _Log.Close()
        objReader.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the same property from both objects and passes when the first value lies within plus
    ''' or minus diss of the second. For example, with a second value of 12 and diss 0.5, a first
    ''' value of 12.3 passes because 11.5 &lt;= 12.3 &lt;= 12.5. Any failure to read or convert is
    ''' logged and returns False.
    ''' </summary>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean

        Dim diss_temp As Double = diss
        Compare2 = False
        Dim obj1 As String, obj2 As String
        Try
            obj1 = CallByName(o1, propertyName, CallType.Get).ToString
            obj2 = CallByName(o2, propertyName, CallType.Get).ToString

            ' obj1 stays a string and is converted to a number by the comparison itself.
            If System.Convert.ToDouble(obj2) + diss_temp >= obj1 And System.Convert.ToDouble(obj2) - diss_temp <= obj1 Then
                Compare2 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            End If
            Return Compare2

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare2 = False
            Return Compare2
        End Try

    End Function

    ''' <summary>
    ''' Passes when the property values of both objects, read as text and trimmed, are exactly
    ''' equal. Leading and trailing spaces are ignored but case is not. Errors are logged and return
    ''' False.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        ' setting attribute
        Dim obj1 As String, obj2 As String
        Compare1 = False
        Dim n1 As Integer
        Dim n2 As Integer
        Try
            obj1 = CallByName(o1, propertyName, CallType.Get).ToString
            obj2 = CallByName(o2, propertyName, CallType.Get).ToString
            n1 = obj1.Trim.Length
            n2 = obj2.Trim.Length

            If obj2.Trim = obj1.Trim Then
                Compare1 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            Else
                Compare1 = False
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & obj1.Trim & " ; " & objType & "." & propertyName & "=" & obj2.Trim)
            End If
            Return Compare1

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare1 = False
            Return Compare1
        End Try

    End Function

    ''' <summary>
    ''' Reads the property from o2 once, then walks the items of o1 and passes at the first item
    ''' whose value equals it. When str is "變數" each item's Code object is read instead of the item
    ''' itself.
    ''' </summary>
    Public Function Compare3(ByVal o1 As Object, ByVal o2 As Object, ByVal str As String) As Boolean ' text object
        ' setting attribute
        Compare3 = False
        Dim obj1 As String, obj2 As String, o As Object
        Try
            Try
                obj2 = CallByName(o2, propertyName, CallType.Get).ToString

                For Each o In o1
                    If str = "變數" Then
                        obj1 = CallByName(o.Code, propertyName, CallType.Get).ToString

                    ElseIf str = "" Then
                        obj1 = CallByName(o, propertyName, CallType.Get).ToString

                    End If
                    If obj1 = obj2 Then
                        Compare3 = True
                        Exit For
                    End If
                Next
            Catch
                Compare3 = False
            End Try
            If Compare3 Then
                _Log.WriteLine(num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            End If
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare3 = False
        End Try
        Return Compare3
    End Function

    ''' <summary>
    ''' Plain-text check that passes when the answer file's whole text appears anywhere inside the
    ''' student file's text. It reads the ".abcd" copy made in execScore and the answer file at the
    ''' answer folder joined with jpg.
    ''' </summary>
    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean ' text object
        ' setting attribute
        Compare4 = False
        Dim fsAns As System.IO.StreamReader
        Dim fsStd As System.IO.StreamReader
        Dim str1 As String, str2 As String
        Try
            sFile = sFile.Replace(".docx", ".abcd")
            ' The answer path is joined without a separator because DecodeOpenFile makes sure the
            ' answer folder ends with a backslash.
            fsStd = New System.IO.StreamReader(System.IO.File.Open(_sDocxPath + "\" + sFile, IO.FileMode.Open))
            fsAns = New System.IO.StreamReader(System.IO.File.Open(_aDocxPath + jpg, IO.FileMode.Open))

            str1 = fsStd.ReadToEnd
            str2 = fsAns.ReadToEnd

            If str1.IndexOf(str2) > -1 Then
                Compare4 = True

            End If
            fsAns.Close()
            fsStd.Close()
            _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare4 = False
        End Try
        Return Compare4
    End Function

    '取得結果欄起始點
    Public Function getStart() As Integer
        ' Scans columns from index 10 and returns the index of the first one that is not an
        ' integer; with fewer than 11 columns it returns 10.
        Dim start As Integer
        start = 10
        For n = 10 To _StrScore.Length - 1
            Try
                start = System.Convert.ToInt32(_StrScore(n))
            Catch ex As Exception
                start = n
                Exit For
            End Try
        Next
        Return start
    End Function

    ''' <summary>
    ''' Compares the Information value of both objects for the given code. Equal text passes, and
    ''' any error is logged and returns False.
    ''' </summary>
    Public Function Compare7(ByVal o1 As Object, ByVal o2 As Object, ByVal iType As Integer) As Boolean ' page of screen object
        Dim obj1 As String, obj2 As String, n As Integer
        ' setting attribute
        Compare7 = False
        Try
            n = 0
            obj1 = o1.information(iType)
            obj2 = o2.information(iType)
            If obj1 = obj2 Then
                Compare7 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & obj1 & " ; " & objType & "." & propertyName & "=" & obj2)
            End If
            Return Compare7
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare7 = False
            Return Compare7
        End Try

    End Function

    ''' <summary>
    ''' Compares built-in document property 14 of both objects as text; the log labels it as a page
    ''' count.
    ''' </summary>
    Public Function Compare9(ByVal o1 As Object, ByVal o2 As Object) As Boolean ' page of screen object
        ' setting attribute
        Dim obj1 As String, obj2 As String, n As Integer
        Compare9 = False
        Try
            n = 0

            obj1 = o1.BuiltInDocumentProperties(14).Value.ToString
            obj2 = o2.BuiltInDocumentProperties(14).Value.ToString
            If obj1 = obj2 Then
                Compare9 = True
                _Log.WriteLine(num & objType & ".頁數=" & obj1 & " ; " & objType & ".頁數=" & obj2)

            Else
                _Log.WriteLine("error" & num & objType & ".頁數=" & obj1 & " ; " & objType & ".頁數=" & obj2)
            End If
            Return Compare9
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare9 = False
            Return Compare9
        End Try
    End Function

    ''' <summary>
    ''' Shapes are numbered from 1. Returns the first shape whose alternative text matches txt
    ''' ignoring case, or Nothing when none matches.
    ''' </summary>
    Public Function getHShape(ByVal o As Object, ByVal txt As String) As Object
        Dim s As Object = Nothing
        For n = 1 To o.Shapes.Count
            If o.Shapes(n).AlternativeText.ToLower = txt.ToLower Then
                s = o.Shapes(n)
                Exit For
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Turns a Chinese property label from the mapping file into the Word property name that
    ''' CallByName reads. Labels not listed pass through unchanged, so a row may also give the
    ''' English name directly. Several labels share one property name.
    ''' </summary>
    Public Function getPropertyName(ByVal src As String) As String
        Dim tar As String = ""
        ' Select Case runs only the first matching Case, so for a label listed more than once only
        ' its first entry takes effect.
        Select Case src
            Case "資料"
                tar = "Text"
            Case "紙張大小"
                tar = "PaperSize"

            Case "列印方向"
                tar = "Orientation"

            Case "名稱"
                tar = "Name"
            Case "大小"
                tar = "Size"

            Case "字元間距"
                tar = "Spacing"

            Case "底線"
                tar = "Underline"

            Case "底線顏色"
                tar = "UnderlineColor"

            Case "字型顏色"
                tar = "Color"

            Case "粗體"
                tar = "Bold"

            Case "斜體"
                tar = "Italic"

            Case "上標"
                tar = "Superscript"

            Case "並列文字"
                tar = "TwoLinesInOne"

            Case "代碼"
                tar = "Code"
            Case "文字對齊"
                tar = "BaseLineAlignment"

            Case "貼齊格線"
                tar = "DisableLineHeightGrid"
            Case "數量"
                tar = "Count"
            Case "對齊方式"
                tar = "Alignment"

            Case "網底背景顏色" 'BackgroundPatternColor 
                tar = "BackgroundPatternColor"

            Case "網底前景顏色" 'ForegroundPatternColor 
                tar = "ForegroundPatternColor"

            Case "段落前分頁"  'PageBreakBefore
                tar = "PageBreakBefore"

            Case "清單文字"
                tar = "ListString"
            Case "左邊縮排"
                tar = "LeftIndent"

            Case "右邊縮排"
                tar = "RightIndent"

            Case "寬度"
                tar = "Width"
            Case "高度"
                tar = "Height"
            Case "線條樣式"
                tar = "LineStyle"
            Case "線條寬度"
                tar = "LineWidth"
            Case "上邊界"
                tar = "TopMargin"

            Case "下邊界"

                tar = "BottomMargin"

            Case "左邊界"
                tar = "LeftMargin"

            Case "右邊界"

                tar = "RightMargin"

            Case "紙張高度"
                tar = "PageHeight"
            Case "紙張寬度"
                tar = "PageWidth"
            Case "快取型態"
                tar = "AutoShapeType"
            Case "前景顏色"
                tar = "ForeColor"
            Case "背景顏色"
                tar = "BackColor"

            Case "替代文字"
                tar = "AlternativeText"

            Case "旋轉角度"
                tar = "Rotation"

            Case "相對水平位置" '="RelativeHorizontalPosition
                tar = "RelativeHorizontalPosition"

            Case "相對垂直位置" '= "RelativeVerticalPosition
                tar = "RelativeVerticalPosition"


            Case "左邊位置"
                tar = "Left"

            Case "上方位置"
                tar = "Top"

            Case "型態"
                tar = "Type"
            Case "圖層"
                tar = "ZOrderPosition"

            Case "透明色彩"
                tar = "TransparencyColor"
            Case "頁頂距離"
                tar = "HeaderDistance"

            Case "頁底距離"
                tar = "FooterDistance"

            Case "垂直對齊"
                tar = "VerticalAlignment"

            Case "分行符號" '訂位單通知 使用"分行符號"，但在作答檔的屬性卻是用"文字x說明 里 的rows檢查(但作答檔的定位符號是)
                tar = "Text"

            Case "前段距離"
                tar = "SpaceBefore"
            Case "欄間距"     '作答檔是"前段距離"
                tar = "SpaceAfter"   'SpaceAfter 欄間距
            Case "分隔線"
                tar = "LineBetween"
            Case "是圖片"   'IsPictureBullet 是圖片 True
                tar = "IsPictureBullet"
            Case "位置"   '在針對清單，Position 清單位置參數
                tar = "Position"
            Case "顏色"   'Color 顏色參數
                tar = "Color"
            Case "儲存格間距"  'Spacing 儲存格間距參數 
                tar = "Spacing"
            Case "顏色索引"   'ColorIndex 顏色索引參數
                tar = "ColorIndex"

            Case "圖案"     'PresetShape 圖案參數
                tar = "PresetShape"
            Case "點樣式"    'DashStyle 點樣式參數
                tar = "DashStyle"
            Case "粗細"     'Weight 粗細
                tar = "Weight"
            Case "圖樣"    'Pattern 圖樣參數
                tar = "Pattern"
            Case "水平相對"    '針對圖形大小
                tar = "RelativeHorizontalSize"
            Case "垂直相對"    '針對圖形大小
                tar = "RelativeVerticalSize"
            Case "透明度"    '針對圖形大小
                tar = "Transparency"
            Case "長寬比例"  'LockAspectRatio 長寬比例參數
                tar = "LockAspectRatio"

            Case "文繞圖形態"     'LockAspectRatio 文繞圖形態參數
                tar = "LockAspectRatio"
            Case "查詢字串"  'QueryString 查詢字串
                tar = "QueryString"
            Case "索引"  'Index 索引
                tar = "Index"
            Case "結果"   'Result 結果
                tar = "Result"
            Case "行高"
                tar = "LineSpacingRule"

            Case "字元寬度"  'Scaling 字元寬度
                tar = "Scaling"
            Case "樣式"  'Style 樣式
                tar = "Style"
            Case "背景顏色索引"
                tar = "BackgroundPatternColorIndex"

            Case "前景顏色索引"
                tar = "ForegroundPatternColorIndex"
            Case "是圖片"   'IsPictureBullet 是圖片 True
                tar = "IsPictureBullet"

            Case "漸層顏色類型"
                tar = "GradientColorType"
            Case "漸層樣式"
                tar = "GradientStyle"
            Case "段落樣式"
                tar = "ParagraphStyle"
            Case "首頁不同"
                tar = "DifferentFirstPageHeaderFooter"
            Case "註腳位置"
                tar = "Location"
            Case "頁碼"
                tar = "Information(1)"
            Case "無行號"  'LineNumbering 無行號
                tar = "NoLineNumber"
            Case "高度百分比"
                tar = "HeightRelative"
            Case "啟用"   'Enabled 啟用
                tar = "Active"
            Case "貼齊字元格線"
                tar = "LayoutMode"
            Case "單面雙頁" 'TwoPagesOnOne 單面雙頁
                tar = "TwoPagesOnOne"
            Case "文字距離"  'DistanceFromText 文字距離
                tar = "DistanceFromText"
            Case "連續編號"  'RestartMode 連續編號
                tar = "RestartMode"
            Case "數值增量"    '針對清單參數
                tar = "CountBy"
                '群組文字 '這是在 文字選項
            Case "浮凸"    '針對清單參數
                tar = "Emboss"
            Case "雙刪除線"
                tar = "DoubleStrikeThrough"
            Case "文字寬度"
                tar = "FitTextWidth"
            Case "首行縮排"
                tar = "FirstLineIndent"
            Case "前段距離" 'SpaceBefore
                tar = "SpaceBefore"
            Case "後段距離" ' SpaceAfter
                tar = "SpaceAfter"
            Case "行距"
                tar = "LineSpacing"
            Case "清單型態"
                tar = "ListType"
            Case "清單文字"
                tar = "ListString"
            Case "頁下距離"
                tar = "DistanceFromBottom"
            Case "頁上距離" 'DistanceFromTop
                tar = "DistanceFromTop"
            Case "頁左距離"
                tar = "DistanceFromLeft"
            Case "頁右距離"
                tar = "DistanceFromRight"
            Case "頁框寬度"
                tar = "ArtWidth"
            Case "東亞換行"
                tar = "FarEastLineBreakControl"
            Case "表格標題" 'HeadingFormat 表格標題參數
                tar = "HeadingFormat"
            Case "內框樣式"
                tar = "InsideLineStyle"
            Case "內框寬度"
                tar = "InsideLineWidth"
            Case "外框樣式"
                tar = "OutsideLineStyle"
            Case "外框寬度"
                tar = "OutsideLineWidth"
            Case "可見"   'Visible True
                tar = "Visible"
            Case "下方距離"
                tar = "DistanceBottom"
            Case "上方距離"
                tar = "DistanceTop"
            Case "左邊距離"
                tar = "DistanceLeft"
            Case "右邊距離"
                tar = "DistanceRight"
            Case "繞邊"
                tar = "TextWrap"
            Case "水平位置"
                tar = "HorizontalPosition"
            Case "垂直位置"
                tar = "VerticalPosition"
            Case "大綱階層"
                tar = "OutlineLevel"

            Case "字型名稱"
                tar = "FontName"
            Case "位址"  '(Web) 位址
                tar = "Address"
            Case "子位址"  '(Web)索引標籤子位址參數
                tar = "SubAddress"
            Case "提示"  '(Web)提示
                tar = "ScreenTip"
            Case "種類"  '(Web)種類
                tar = "Kind"
            Case "橫向文字"  '(Web)橫向文字
                tar = "HorizontalInVertical"

                '陰影  
            Case "陰影材質"  '陰影 材質
                tar = "Texture"

            Case "編號值"   '清單 代碼
                tar = "ListValue"


            Case "亮度" '圖片調整  亮度
                tar = "Brightness"
            Case "對比" '圖片調整 對比
                tar = "Contrast"

            Case "區域名稱" '語言 區域性Local
                tar = "NameLocal"
            Case "狀態"   '表單效果 狀態
                tar = "State"
            Case "主文件"   '主文件型態 列印合併
                tar = "MainDocumentType"
            Case "上標"   '調整-字型參數 上標
                tar = "Superscript"


            Case "大小寫"   '更正大小寫
                tar = "Case"
            Case "慣用寬度"     '這是針對表格
                tar = "PreferredWidth"
            Case "高度規則"
                '針對表格
                tar = "HeightRule"
            Case "凹凸樣式"
                '針對表格
                tar = "BevelTopType"
            Case "凹凸"
                '針對表格
                tar = "BevelBottomType"
            Case "凹凸深度"   'BevelTopDepth 凹凸深度
                '針對表格
                tar = "BevelTopDepth"

            Case "表材"  '材質代表表格
                '針對表格
                tar = "PresetMaterial"
            Case "深度"     '針對表格
                tar = "Depth"


            Case "圖形重疊" 'AllowOverlap 圖形重疊
                tar = "AllowOverlap"
            Case "清單層編"
                tar = "ListLevelNumber"
            Case "數字格式"
                tar = "NumberFormat"
            Case "數字位置"
                tar = "NumberPosition"
            Case "定位點位置"
                tar = "TabPosition"
            Case "文字位置" 'TextPosition (Web)文字位置參數
                tar = "TextPosition"
            Case "外框字"
                '文字效果 外框
                tar = "Outline"
            Case "斷字區" 'HyphenationZone 斷字區
                tar = "HyphenationZone"
            Case "前置字元"
                tar = "Leader"
            Case "儲存格右邊界"
                tar = "RightPadding"
            Case "儲存格左邊界"
                tar = "LeftPadding"
            Case "列索引"
                tar = "RowIndex"
            Case "外顏色索引" 'OutsideColorIndex 外框底色顏色
                tar = "OutsideColorIndex"
            Case "每頁行數" 'LinesPage 每頁行數
                tar = "LinesPage"
            Case "啟用" 'Active
                tar = "Active"
            Case "外框顏色" '(Web) 外框顏色
                tar = "OutsideColor"
            Case "材質類型" 'TextureType 紋理類型
                tar = "TextureType"
            Case "奇偶不同" 'OddAndEvenPagesHeaderFooter 奇偶不同
                tar = "OddAndEvenPagesHeaderFooter"
            Case "長度"
                tar = "Radius"
            Case "標題列" 'ApplyStyleHeading Rows 標題列
                tar = "ApplyStyleHeadingRows"
            Case "帶狀列" 'ApplyStyleRowBands 帶狀列
                tar = "ApplyStyleRowBands"
            Case "上間距"
                tar = "TopPadding"
            Case "下間距"
                tar = "BottomPadding"
            Case "左間距"
                tar = "LeftPadding"
            Case "右間距"
                tar = "RightPadding"
            Case "放大高度" 'LinesToDrop 放大高度
                tar = "LinesToDrop"
            Case "藝術寬度"
                tar = "ArtWidth"
            Case "配色"
                tar = "RGB"
            Case "首欄"
                tar = "ApplyStyleFirstColumn"
            Case "位移X" '(VML) 位移量X
                tar = "OffsetX"

            Case "位移Y" '(VML) 位移量Y
                tar = "OffsetY"

            Case "立前" 'PresetExtrusionDirection 預設的立前
                tar = "PresetExtrusionDirection"
            Case "文效" 'TextEffect (VML)文效參數
                tar = "TextEffect"
            Case "特效" 'PresetShape 特效參數
                tar = "PresetShape"
            Case "漸角" 'GradientAngle 漸角
                tar = "GradientAngle"

            Case "旋格" ' WarpFormat  旋格
                tar = "WarpFormat"

            Case "文引" 'DocumentMap 文件引導模式
                tar = "DocumentMap"
            Case Else
                tar = src
        End Select
        Return tar
    End Function

    ''' <summary>
    ''' Turning off inlining and optimization keeps this method and its counting loop as written.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub Close()
        ' Documents are closed and Word is quit before any file is deleted, so the files are no
        ' longer held open by Word.
        closeDocuments()
        eProgress.Text = "正在結束作業..."
        System.Windows.Forms.Application.DoEvents()
        CType(_wd, Word._Application).Quit()
        ' Releasing the COM reference and then forcing a collection lets the Word process end
        ' before the deletions below.
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_wd)

        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        Dim i As Integer
        i = 0
        Do Until i = 100000 '不能刪，讓垃圾煩茓釋放數復回收放。
            i = i + 1
        Loop

        ' Errors while deleting are ignored, so the progress window below is still closed.
        Try
            ' Each delete loop keeps running while Dir still finds the file.
            Do While Not Dir(Module2.AnsPath + _dDocxFile) = ""
                System.IO.File.Delete(Module2.AnsPath + _dDocxFile)
            Loop

            ' Copies whose extension is not "docx" are deleted; a name still ending in "docx" is
            ' rewritten in the array and the check repeats on the new name.
            For i = 0 To sFilecopy.Length - 1
                Do While Not Dir(sDocxPath + "\" + sFilecopy(i)) = ""
                    If sFilecopy(i).Substring(InStrRev(sFilecopy(i), ".")) = "docx" Then
                        sFilecopy(i) = Replace(sFilecopy(i), "docx", "accd", Compare:=vbBinaryCompare)
                    Else
                        System.IO.File.Delete(sDocxPath + "\" + sFilecopy(i))
                    End If
                Loop
            Next
        Catch

        End Try

        System.Windows.Forms.Application.DoEvents()
        eProgress.Close()
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
