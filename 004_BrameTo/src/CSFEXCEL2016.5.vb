' Compares Excel objects and workbooks through late binding against criteria held in shared class
' state: the _StrScore entries, propertyName, cellAddress, sheetName and the open workbook names.
' Each function returns True on a match and False at the first mismatch. Any exception is caught,
' logged to _Log with the num prefix, and turned into False. Property names are read at run time
' through CallByName, so o1 and o2 must expose whatever members the criteria name.
Imports micro= Microsoft.Office.Interop
Imports mexcel= Microsoft.Office.Interop.Excel

Partial Public Class CSFEXCEL2016

#Region "Sub"


    ''' <summary>
    ''' Walks _StrScore from index 11 onward, comparing o1 with o2 one criterion at a time. An entry
    ''' with no comma names a property read directly on both objects. An entry like "font,Bold"
    ''' reads the property on the sub-object chosen by the tag. Values are compared as strings, so 1
    ''' and "1" count as equal.
    ''' </summary>
    Public Function Compare71(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim tv1, tv2 As String
        Dim compareOBJ, compareOBJ1 As Object
        Try
            For i As Integer = 11 To _StrScore.Length - 1
                Dim realPropertyName As String = ""
                If _StrScore(i).IndexOf(",") = -1 Then
                    realPropertyName = getPropertyName(_StrScore(i))
                    tv2 = CallByName(o2, realPropertyName, CallType.Get).ToString
                    tv1 = CallByName(o1, realPropertyName, CallType.Get).ToString
                    If tv2 = tv1 Then
                    Else
                        Return False
                    End If
                Else
                    ' tag1(0) is the sub-object tag, and tag1(1) is both the property name and,
                    ' for format1, the list of required fragments.
                    Dim tag1 As String() = _StrScore(i).Trim.Split(",")
                    Dim tag2 As String = tag1(0)
                    realPropertyName = getPropertyName(tag1(1))

                    ' The tag is lowercased only for this Select. The later format1 test compares
                    ' tag2 exactly as written.
                    Select Case tag2.ToLower
                        Case "font"
                            compareOBJ = o2.font
                            compareOBJ1 = o1.font
                        Case "inline"
                            compareOBJ = o2.interior
                            compareOBJ1 = o1.interior
                        Case "icon_criteria"
                            compareOBJ = o2.IconCriteria
                            compareOBJ1 = o1.IconCriteria
                        Case "color_criteria"
                            compareOBJ = o2.ColorScaleCriteria
                            compareOBJ1 = o1.ColorScaleCriteria
                        Case "data_bar"
                            compareOBJ = o2.BarColor
                            compareOBJ1 = o1.BarColor
                        Case "format_color"
                            compareOBJ = o2.FormatColor
                            compareOBJ1 = o1.FormatColor
                        Case "appliesto"
                            compareOBJ = o2.AppliesTo
                            compareOBJ1 = o1.AppliesTo
                        Case "iconset"
                            compareOBJ = o2.IconSet
                            compareOBJ1 = o1.IconSet
                        Case "barcolor"
                            compareOBJ = o2.barcolor
                            compareOBJ1 = o1.barcolor
                        Case "barborder"
                            compareOBJ = o2.barborder
                            compareOBJ1 = o1.barborder
                    End Select


                    ' For format1, the property is looked up from the tag itself, and only o2 is
                    ' read. With tag1(1) = "a^b", o2's string must contain both "a" and "b"
                    ' somewhere, in any order.
                    If tag2 = "format1" Then
                        realPropertyName = getPropertyName(tag2)
                        Dim arr As String() = tag1(1).Split("^")
                        tv2 = CallByName(o2, realPropertyName, CallType.Get).ToString
                        For j As Integer = 0 To arr.Length - 1
                            If tv2.IndexOf(arr(j)) = -1 Then
                                Return False
                            End If
                        Next
                    Else
                        tv2 = CallByName(compareOBJ, realPropertyName, CallType.Get).ToString
                        tv1 = CallByName(compareOBJ1, realPropertyName, CallType.Get).ToString
                        If tv2 = tv1 Then
                        Else
                            Return False
                        End If
                    End If
                End If

            Next
            Return True
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Succeeds only when the protected object has a password. It then unprotects the object, using
    ''' the last _StrScore entry as the password, and logs text 8.
    ''' </summary>
    Public Function Compare9(ByVal o1 As Object) As Boolean
        Try
            If o1.HasPassword = True Then
                o1.unprotect(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                _Log.WriteLine(num & objectStr & ":=" & csfutility130.utility.get_txt(8, ""))
                Return True
            Else
                _Log.WriteLine(num & "error:must set password.")
                Return False
            End If
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The second workbook's name replaces "xlsx" in _currentFile with the last four characters of
    ''' _tag_file. For example, "a.xlsx" with a _tag_file ending "xlsm" gives "a.xlsm".
    ''' </summary>
    Public Function Compare10() As Boolean
        Try
            Dim shapes1, shapes2 As Object
            Dim tempname1, tempname2 As String
            tempname1 = _currentFile
            tempname2 = _currentFile.Replace("xlsx", _tag_file.Substring(_tag_file.Length - 4))
            shapes1 = _ex.Workbooks(tempname1).Sheets(sheetName).Shapes
            shapes2 = _ex.Workbooks(tempname2).Sheets(sheetName).Shapes
            ' cellAddress is expected as "row:col,row:col". For example, "2:1,10:5" bounds rows 2
            ' to 10 and columns 1 to 5, inclusive. Fewer parts make the indexing throw, which
            ' leads to False.
            Dim RangeIn() As String = cellAddress.Split(",")
            Dim StartPo As String = RangeIn(0)
            Dim EndPo As String = RangeIn(1)

            Dim tempStart() As String = RangeIn(0).Split(":")
            Dim tempEnd() As String = RangeIn(1).Split(":")

            Dim startRow As Integer = Convert.ToInt32(tempStart(0))
            Dim startCol As Integer = Convert.ToInt32(tempStart(1))
            Dim endRow As Integer = Convert.ToInt32(tempEnd(0))
            Dim endCol As Integer = Convert.ToInt32(tempEnd(1))

            ' Only shapes in the second workbook are checked, and only those whose top-left cell
            ' lies inside the bounds. Shapes in the first workbook with no counterpart are not
            ' examined.
            For Each sp As Object In shapes2
                If Convert.ToInt32(sp.TopLeftCell.Row) >= startRow And Convert.ToInt32(sp.TopLeftCell.Column) >= startCol _
                And Convert.ToInt32(sp.TopLeftCell.Row) <= endRow And Convert.ToInt32(sp.TopLeftCell.Column) <= endCol Then
                    Dim textStr As String = CallByName(sp, propertyName, CallType.Get).ToString
                    Dim line2 As Boolean
                    line2 = False
                    ' A match needs the same property text plus the same top-left and bottom-right
                    ' cells. Shape size within those cells is not compared.
                    For Each line As Object In shapes1
                        Dim lineStr As String = CallByName(line, propertyName, CallType.Get).ToString
                        If textStr = lineStr AndAlso (line.TopLeftCell.Row = sp.TopLeftCell.Row _
                        And line.TopLeftCell.Column = sp.TopLeftCell.Column _
                        And line.BottomRightCell.Column = sp.BottomRightCell.Column _
                        And line.BottomRightCell.row = sp.BottomRightCell.row) Then
                            line2 = True
                            Exit For
                        End If
                    Next

                    ' One unmatched shape fails the whole check immediately.
                    If line2 = False Then
                        _Log.WriteLine(num & objectStr & ":=" & csfutility130.utility.get_txt(8, ""))
                        Return False
                    End If
                End If
            Next
            Return True

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares an indexable property of o1 and o2, first by Length and then element by element as
    ''' strings. It re-reads the property through CallByName on each access instead of caching it.
    ''' </summary>
    Public Function Compare11(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare11 = False
        Try
            If CallByName(o1, propertyName, CallType.Get).Length <> CallByName(o2, propertyName, CallType.Get).Length Then
                Compare11 = False
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & csfutility130.utility.get_txt(9, ""))
                Exit Function
            Else
                ' Indexing runs from 1 through Length, matching the 1-based collections this
                ' property returns.
                For i As Integer = 1 To CallByName(o1, propertyName, CallType.Get).Length
                    If CallByName(o1, propertyName, CallType.Get)(i).ToString <> CallByName(o2, propertyName, CallType.Get)(i).ToString Then
                        Compare11 = False
                        ' The logged value is o1's element at the first differing index.
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & csfutility130.utility.get_txt(7, "") & CallByName(o1, propertyName, CallType.Get)(i))
                        Exit Function
                    End If
                Next
                Compare11 = True
                _Log.WriteLine(num & objectStr & ":=" & csfutility130.utility.get_txt(8, ""))
            End If

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare11 = False
        End Try
    End Function

#End Region

End Class
