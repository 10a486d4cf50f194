' Checks values taken from an open Excel workbook against expected settings and writes a pass or
' fail line to _Log for each check. Every check reads state shared across the class rather than
' taking it as arguments: propertyName selects the check, sheetName and cellAddress locate the
' cells, _StrScore holds the expected values, and num and objectStr prefix the log text. Failure
' lines begin with "error" and success lines begin with num. The workbook is found among those
' already open in _ex by its file name, so the file must be open before any check runs.
Imports Microsoft.Office.Interop
Imports BELVIFEN2016_rsa.BELVIFEN

Partial Public Class CSFEXCEL2016

    ''' <summary>
    ''' Returns True only when the cells at cellAddress pass the "has_data" or "has_image" test. Any
    ''' other propertyName falls through to False without logging anything. An exception of any kind
    ''' is logged and turned into False.
    ''' </summary>
    Public Function Compare3() As Boolean
        Try
            Dim sCpltxt As String
            Dim bRes As Boolean
            Dim I, J As Integer
            Dim shtCmt As Object

            bRes = False

            ' The open workbook is looked up by file name only, so "C:\data\book.xlsx" becomes
            ' "book.xlsx".
            Dim xlsx As String = _sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)

            If propertyName = "has_data" Then
                ' A colon marks a multi-cell range such as "A1:B3", which is checked cell by cell;
                ' a single address is read once as a whole.
                If cellAddress.IndexOf(":") > -1 Then
                    'check all cell in cell range
                    With _ex.Workbooks(xlsx).Sheets(sheetName)
                        shtCmt = .Range(cellAddress)
                    End With
                    ' The first empty cell logs its blank value and ends the check. No later cells
                    ' are inspected.
                    For I = 1 To shtCmt.count
                        With shtCmt.cells(I)
                            If Convert.ToString(.value) = "" Then
                                bRes = False
                                _Log.WriteLine("error" & num & _
                                                objectStr & "." & propertyName & _
                                                "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & _
                                                 objectStr & "." & propertyName & _
                                                 "=" & shtCmt.cells(I).value)
                                Return bRes
                            End If
                        End With
                    Next
                Else
                    With _ex.Workbooks(xlsx).Sheets(sheetName)
                        shtCmt = .Range(cellAddress)
                    End With
                    ' Reading Value late-bound and assigning it to a String makes an empty cell
                    ' compare equal to "".
                    sCpltxt = CallByName(shtCmt, "Value", CallType.Get)

                    If sCpltxt = "" Then
                        bRes = False
                        _Log.WriteLine("error" & num & _
                                                objectStr & "." & propertyName & _
                                                "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & _
                                                 objectStr & "." & propertyName & _
                                                 "=" & sCpltxt)
                        Return bRes
                    End If
                End If

                ' On success both sides of the log line show the expected text, because no single
                ' cell value represents the whole range.
                _Log.WriteLine(num & _
                                                objectStr & "." & propertyName & _
                                                "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & _
                                                 objectStr & "." & propertyName & _
                                                 "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0))
                ' Since propertyName cannot also equal "has_image", this True reaches the final
                ' Return unchanged.
                bRes = True
            End If

            If propertyName = "has_image" Then
                Dim shtCmt3 As Object
                With _ex.Workbooks(xlsx).Sheets(sheetName)
                    shtCmt3 = .Range(cellAddress)
                End With
                ' For a range, each cell must hold its own shape. A shape spanning several cells
                ' does not count for any of them.
                If cellAddress.IndexOf(":") > -1 Then
                    'check all cell in cell range
                    For I = 1 To shtCmt3.count
                        Dim bfind As Boolean = False
                        With shtCmt3.cells(I)
                            ' All shapes on the sheet are scanned again for every cell, so the
                            ' work grows with cells times shapes.
                            For J = 1 To _ex.Workbooks(xlsx).Sheets(sheetName).shapes.count
                                ' Progress text is refreshed for each shape examined.
                                chgProgressText()
                                Dim rg As Object
                                Dim rg2 As Object
                                With _ex.Workbooks(xlsx).Sheets(sheetName)
                                    rg = .shapes(J).TopLeftCell
                                End With
                                With _ex.Workbooks(xlsx).Sheets(sheetName)
                                    rg2 = .shapes(J).BottomRightCell
                                End With
                                ' Both corners must land on this cell's row and column, meaning
                                ' the shape lies entirely inside it.
                                If (rg.column = .column And rg.row = .row) And _
                                   (rg2.row = .row And rg2.column = .column) Then
                                    bfind = True
                                    Exit For
                                End If
                            Next
                        End With
                        If bfind = False Then
                            bRes = False
                            ' The failing cell is logged by its row and column numbers rather than
                            ' by its address.
                            _Log.WriteLine("error" & num & _
                                            objectStr & "." & propertyName & _
                                            "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & _
                                             objectStr & "." & shtCmt3.cells(I).Row & ":" & _
                                             shtCmt3.cells(I).Column & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                            Return bRes
                        End If
                    Next
                    _Log.WriteLine(num & _
                                                    objectStr & "." & propertyName & _
                                                    "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & _
                                                     objectStr & "." & propertyName & _
                                                     "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                    Return True
                End If

                ' For a single cell, the corner cells' Address strings are compared with the
                ' target's Address, and the first shape fitting inside it succeeds.
                For J = 1 To _ex.Workbooks(xlsx).Sheets(sheetName).shapes.count
                    Dim bresult As Object = (_ex.Workbooks(xlsx).Sheets(sheetName).shapes(J).TopLeftCell.Address = shtCmt3.Address)
                    If (bresult) And _ex.Workbooks(xlsx).Sheets(sheetName).shapes(J).BottomRightCell.Address = shtCmt3.Address Then
                        bRes = True
                        _Log.WriteLine(num & _
                                                   objectStr & "." & propertyName & _
                                                   "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & _
                                                    objectStr & "." & propertyName & _
                                                    "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                        Return bRes
                    End If
                Next
            End If
            ' This is reached with False when no shape matched a single cell. Nothing is logged in
            ' that case.
            Return bRes
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes when the numeric property values of o1 and o2 differ by no more than the tolerance
    ''' held in the last _StrScore entry.
    ''' </summary>
    Public Function Compare4(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        ' This conversion runs before Try, so an unparsable tolerance raises to the caller instead
        ' of being logged.
        Dim fdif As Double = Convert.ToDouble(_StrScore(_StrScore.Length - 1).Trim)
        Dim bRes As Boolean = False
        Try
            Dim str1 As String = CallByName(o1, propertyName, CallType.Get).ToString
            Dim str2 As String = CallByName(o2, propertyName, CallType.Get).ToString
            ' str1 is converted to a number for each comparison, so the test is |str1 - str2| <=
            ' fdif. For example, str2 "10", fdif 0.5 and str1 "10.3" give 10.5 >= 10.3 and 9.5 <=
            ' 10.3, so the check passes.
            If Convert.ToDouble(str2) + fdif >= str1 And _
                Convert.ToDouble(str2) - fdif <= str1 Then
                _Log.WriteLine(num + objectStr + "." + propertyName + "=" + str1 + " ; " + objectStr + "." + propertyName + "=" + str2)
                bRes = True
            Else
                _Log.WriteLine("error" + num + objectStr + "." + propertyName + "=" + str1 + " ; " + objectStr + "." + propertyName + "=" + str2)
            End If
            Return bRes
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            bRes = False
            Return bRes
        End Try
    End Function

    ''' <summary>
    ''' Looks for a shape on the sheet whose property value and top-left cell both equal those of
    ''' o2.
    ''' </summary>
    Public Function Compare5(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim pos As String = _StrScore(9).Trim()
        Try
            ' Any pos other than "cell", or a search with no match, reaches the end of the
            ' function and returns the Boolean default of False without logging.
            If pos = "cell" Then
                Dim row As Integer = o2.topleftcell.row
                Dim col As Integer = o2.topleftcell.column
                Dim str2 As String = CallByName(o2, propertyName, CallType.Get).ToString
                Dim i As Integer
                With _ex.Workbooks(_sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)).Sheets(sheetName)
                    For i = 1 To .shapes.count
                        ' o1 is overwritten with each shape in turn, so the value passed in is
                        ' never read.
                        o1 = _ex.Workbooks(_sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)).Sheets(sheetName).shapes(i)
                        Dim str1 As String = CallByName(o1, propertyName, CallType.Get).ToString
                        If str1 = str2 Then
                            Dim ro As Integer = o1.topleftcell.row
                            Dim co As Integer = o1.topleftcell.column
                            ' A shape with the same property value elsewhere on the sheet does not
                            ' count. Its top-left row and column must also match.
                            If ro = row And _
                                co = col Then
                                _Log.WriteLine(num + objectStr + "." + propertyName + "=" + str1 + " ; " + objectStr + "." + propertyName + "=" + str2)
                                Return True
                            End If
                        End If

                    Next
                End With
            End If

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests whether items in the collection o1 carry the expected text from _StrScore(10).
    ''' check_exist decides whether that text is required or forbidden.
    ''' </summary>
    Public Function Compare6(ByVal o1 As Object, ByVal check_exist As Boolean) As Boolean
        Dim bRet As Boolean = False
        Dim str1 As String

        Try
            Dim str As String = _StrScore(10)
            If check_exist Then
                ' With "^" present, the entry is a list of fragments that every item must contain,
                ' rather than one exact value.
                If str.IndexOf("^") > -1 Then
                    ' The text before the first caret is skipped because the loop starts at index
                    ' 1. For example, "^abc^def" splits into "", "abc" and "def", and each item
                    ' must contain both "abc" and "def".
                    Dim allstr() As String = str.Split("^"c)
                    For Each ment As Object In o1
                        str1 = CallByName(ment, propertyName, CallType.Get).ToString
                        Dim i As Integer = 0
                        For i = 1 To allstr.Length - 1
                            If str1.IndexOf(allstr(i)) = -1 Then
                                bRet = False
                                _Log.WriteLine("error" + num + objectStr + "." + propertyName + "=" + str1 + " 找不到; " + allstr(i))
                                Return bRet

                            End If
                        Next
                    Next
                    ' Reached once every item contains every fragment. An empty o1 also lands
                    ' here, with str1 still Nothing.
                    bRet = True
                    _Log.WriteLine(num + objectStr + "." + propertyName + "=" + str1)
                    Return bRet
                End If
                bRet = False
                '*****資料輸入會有延遲,查詢時會有無資料情形要加這行
                System.Threading.Thread.Sleep(600)
                ' Without carets, one item whose value equals the entry exactly is enough to pass.
                For Each ment As Object In o1
                    str1 = CallByName(ment, propertyName, CallType.Get).ToString
                    If str1 = str Then
                        bRet = True
                        _Log.WriteLine(num + objectStr + "." + propertyName + "=" + str1)
                        Return bRet
                    End If
                Next
            Else
                ' In the forbidden mode, any exact match fails at once.
                For Each ment As Object In o1
                    str1 = CallByName(ment, propertyName, CallType.Get).ToString
                    If str1 = str Then
                        bRet = False
                        _Log.WriteLine("error" + num + objectStr + "." + str1 + " 不可存在 ")
                        Return bRet
                    End If
                Next
                ' No item matched, so the forbidden value is absent and the check passes.
                bRet = True
                _Log.WriteLine(num + objectStr + "." + propertyName + "=" + str1)
                Return bRet
            End If

            ' Reached only in the required mode when no item matched exactly. The last value read
            ' is logged next to the expected one.
            _Log.WriteLine("error" + num + objectStr + "." + propertyName + "=" + str1 + " " + utility.get_txt(7, "") + "; " + str)
            Return bRet
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            bRet = False
        End Try
        ' After a caught exception, bRet has already been reset to False.
        Return bRet
    End Function

End Class
