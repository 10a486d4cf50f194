' Grading checks compare a value read from an Excel output against the expected script value and
' write one pass line, or a line starting with "error", to _Log. Compare1 tests equality. Compare2
' requires every '^'-separated keyword from the script row chosen by getStart. Compare3 checks
' cells for content or for a picture that fits inside them. Compare4 accepts a number within a
' tolerance. All of them read shared class state that must be set before the call: propertyName,
' sheetName, cellAddress, num, objectStr, _ex and _StrScore. A caught exception is logged and the
' function then ends with its default result, False.
Imports Microsoft.Office.Interop

Partial Public Class ExcelScore
    ''' <summary>
    ''' 比對字串
    ''' </summary>
    ''' <param name="o1"></param>
    ''' <param name="o2"></param>
    ''' <returns></returns>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object, ByVal SCase As Boolean) As Boolean
        Dim result As Boolean = False
        Dim value1 As String = ""
        Dim value2 As String = ""
        Try
            ' Activates the same sheet and its cell A1 in workbook 2 and then in workbook 1, so
            ' workbook 1's sheet is left active before the values are read.
            If propertyName = "FilterMode" Then
                _ex.Workbooks(2).Sheets(sheetName).Activate()
                _ex.Workbooks(2).Sheets(sheetName).Range("A1").Activate()
                _ex.Workbooks(1).Sheets(sheetName).Activate()
                _ex.Workbooks(1).Sheets(sheetName).Range("A1").Activate()
            End If
            ' Both values are lowercased here for the case-insensitive branch, and an empty result
            ' stays "".
            Dim sv1, sv2 As String
            sv1 = get_value(o1)
            If sv1 <> "" Then
                value1 = sv1.ToLower
            End If
            sv2 = get_value(o2)
            If sv2 <> "" Then
                value2 = sv2.ToLower
            End If
            ' For every property except Text, an empty expected value (o2) counts as a pass and
            ' nothing is logged; this also holds when SCase is True.
            If propertyName <> "Text" Then
                If value2 Is Nothing Or value2 = "" Then
                    Return True
                End If
            End If
            ' Case-insensitive path: "TRUE" and "True" both become "true" and pass.
            If SCase = False Then
                If value1.ToLower = value2.ToLower Then
                    result = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & value1 & " ; " & objectStr & "." & propertyName & "=" & value2)
                Else
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & value1 & " ; " & objectStr & "." & propertyName & "=" & value2)
                End If
            Else
                ' The values are read again because value1 and value2 were lowercased above; the
                ' ordinal compare is exact, so "Abc" against "abc" fails.
                value1 = get_value(o1)
                value2 = get_value(o2)
                If String.CompareOrdinal(value1, value2) <> 0 Then
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & value1 & " ; " & objectStr & "." & propertyName & "=" & value2)
                Else
                    result = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & value1 & " ; " & objectStr & "." & propertyName & "=" & value2)
                End If

            End If
            Return result
        Catch ex As Exception
            ' Unlike the other checks, this error line also records the sheet and cell address.
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            result = False
        End Try
    End Function
    ''' <summary>
    ''' 比對文字
    ''' </summary>
    ''' <param name="o1"></param>
    ''' <param name="o2"></param>
    ''' <param name="compareSrc">是否要比對src</param>
    ''' <returns></returns>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal compareSrc As Boolean) As Boolean
        Dim result As Boolean = False
        Try


            Dim str1 As String '實際輸出結果
            Dim str2 As String '腳本內容
            str1 = get_value(o1)
            str2 = get_value(o2)
            ' The script entry at getStart's index is split on '^'; for example, "sum^total"
            ' requires both words in the output, ignoring case. An empty segment, such as one left
            ' by a trailing '^', always matches because IndexOf of "" is 0.
            Dim f As String() = _StrScore(getStart()).Split("^"c)
            For i = 0 To f.Length - 1
                ' The first missing keyword is logged and ends the check with False, so later
                ' keywords are not tested.
                If str1.ToLower.IndexOf(f(i).ToLower) = -1 Then
                    result = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & str1 & " ; 找不到" & f(i))
                    Return result
                End If
            Next
            ' With compareSrc, the raw Value properties are also compared exactly through late
            ' binding; a Value of Nothing makes ToString throw, which the Catch turns into False.
            If compareSrc Then
                Dim srcStr1 As String
                Dim srcStr2 As String
                srcStr1 = CallByName(o1, "Value", CallType.Get).ToString
                srcStr2 = CallByName(o2, "Value", CallType.Get).ToString
                If srcStr1 <> srcStr2 Then
                    result = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & srcStr1 & " ; " & objectStr & "." & propertyName & "=" & srcStr2)
                    Return result
                End If
            End If

            '驗證結果
            result = True
            ' The pass line shows the text values, not the source values compared above.
            _Log.WriteLine(num & objectStr & "." & propertyName & "=" & str1 & " ; " & objectStr & "." & propertyName & "=" & str2)
            Return result
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            result = False
        End Try
    End Function
    '取讀取腳本驗證資料開始=柱
    Public Function getStart() As Integer

        ' Returns the first entry from index 9 on that contains '^'. If none does, it returns 10.
        Dim start As Integer = 10
        ' The search starts at index 9. For example, if index 9 holds "abc" and index 10 holds
        ' "x^y", it returns 10. With fewer than ten entries the loop never runs.
        For i = 9 To _StrScore.Length - 1
            If _StrScore(i).IndexOf("^") > -1 Then
                Return i
            End If
        Next
        Return start
    End Function
    ''' <summary>
    ''' 有資料,有圖片
    ''' </summary>
    ''' <returns></returns>
    Public Function Compare3() As Boolean
        Dim result As Boolean = False
        Try
            Dim bookname As String
            Dim str2 As String
            ' The workbook is looked up in _ex by the file name after the last backslash, so it
            ' must already be open under that name.
            bookname = _sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)
            If propertyName = "有資料" Then
                ' A range such as "A1:B3" is checked cell by cell, and the first blank cell fails;
                ' Convert.ToString turns an empty cell's Nothing into "".
                If cellAddress.IndexOf(":") > -1 Then
                    Dim cellarray = (_ex.Workbooks.Item(bookname).Sheets(sheetName).Range(cellAddress))
                    For i As Integer = 1 To cellarray.count
                        If Convert.ToString(cellarray.cells(i).value) = "" Then
                            result = False
                            _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=有資料" & " ; " & objectStr & "." & propertyName & "=" & cellarray.cells(i).value)
                            Return result
                        End If
                    Next

                Else
                    ' An empty single cell gives Nothing, which VB treats as equal to "", so it
                    ' fails too.
                    Dim cell1 = _ex.Workbooks.Item(bookname).Sheets(sheetName).Range(cellAddress)
                    str2 = cell1.Value
                    If str2 = "" Then
                        result = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=有資料 ; " & objectStr & "." & propertyName & "=" & str2)
                        Return result
                    End If
                End If
                _Log.WriteLine(num & objectStr & "." & propertyName & "=有資料 ; " & objectStr & "." & propertyName & "=有資料")
                result = True
            End If
            ' A cell counts as having a picture only when some shape's top-left and bottom-right
            ' cells are both that cell; a shape spanning two cells matches neither.
            If propertyName = "有圖片" Then

                Dim cell2 = _ex.Workbooks.Item(bookname).Sheets(sheetName).Range(cellAddress)
                If cellAddress.IndexOf(":") > -1 Then
                    For j As Integer = 1 To cell2.count
                        Dim judgeTag As Boolean = False
                        Dim th As Object
                        th = cell2.cells(j)
                        For k As Integer = 1 To _ex.Workbooks.Item(bookname).Sheets(sheetName).shapes.count
                            chgProgressText()
                            Dim tl As Object
                            Dim br As Object
                            tl = _ex.Workbooks.Item(bookname).Sheets(sheetName).shapes(k).TopLeftCell
                            br = _ex.Workbooks.Item(bookname).Sheets(sheetName).shapes(k).BottomRightCell
                            If (tl.column = th.column And tl.row = th.row) And (br.row = th.row And br.column = th.column) Then
                                judgeTag = True
                                Exit For
                            End If

                        Next
                        ' The first cell with no fitting shape fails, and its row and column are
                        ' logged.
                        If judgeTag = False Then
                            result = False
                            _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=有圖片" & " ; " & objectStr & "." & th.Row & ":" & th.Column & "=無圖片")
                            Return result
                        End If

                    Next
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=有圖片 ; " & objectStr & "." & propertyName & "=有圖片")

                    result = True
                    Return result

                Else
                    ' In the single-cell case the first fitting shape passes; if none fits, the
                    ' loop ends silently and False is returned without a log line.
                    For m As Integer = 1 To _ex.Workbooks.Item(bookname).Sheets(sheetName).shapes.count
                        Dim shp As Object = _ex.Workbooks.Item(bookname).Sheets(sheetName).shapes(m)
                        If (shp.TopLeftCell.row = cell2.row And shp.TopLeftCell.column = cell2.column) And (shp.BottomRightCell.row = cell2.row And shp.BottomRightCell.column = cell2.column) Then
                            result = True


                            _Log.WriteLine(num & objectStr & "." & propertyName & "=有圖片 ; " & objectStr & "." & propertyName & "=有圖片")
                            Return result
                        End If
                    Next

                End If

            End If
            ' Any propertyName other than these two returns False without logging.
            Return result
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            result = False
        End Try
    End Function

    Public Function Compare4(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim result As Boolean
        ' The tolerance is the last _StrScore entry and is parsed before the Try, so a non-numeric
        ' entry raises to the caller.
        Dim n As Double = Convert.ToDouble(_StrScore(_StrScore.Length - 1).Trim)
        result = False
        '比對實際輸出結果
        Try
            Dim str1 As String '實際輸出結果
            Dim str2 As String '腳本內容
            str1 = get_value(o1)
            str2 = get_value(o2)
            ' The check passes when the output lies inclusively within expected ± n; with expected
            ' 10 and n 0.5, 10.4 passes and 10.6 fails. A non-numeric expected value throws and
            ' ends as False.
            If Convert.ToDouble(str2) + n >= str1 And Convert.ToDouble(str2) - n <= str1 Then

                _Log.WriteLine(num & objectStr & "." & propertyName & "=" & str1 & " ; " & objectStr & "." & propertyName & "=" & str2)
                result = True
            Else
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & str1 & " ; " & objectStr & "." & propertyName & "=" & str2)
            End If

            Return result
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            result = False
        End Try
    End Function

End Class
