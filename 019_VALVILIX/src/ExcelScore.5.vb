' Compares Excel objects reached through late binding and reports whether they match. Each method
' returns True on a full match and False on the first mismatch or on any exception, which it
' writes to _Log prefixed with num. Compare71 works through the score entries in _StrScore. It
' sets the shared propertyName field just before each get_value call. Compare10 matches shapes
' between two open workbooks by position and property value. Compare11 compares two array-valued
' properties element by element, and Compare9 tries a sheet password.
Imports Microsoft.Office.Interop
Imports System.IO
Partial Public Class ExcelScore



    ''' <summary>
    ''' Entries of _StrScore from index 11 onward are checked in order. An entry without a comma
    ''' compares a value read from o2 with one read from o1. An entry "object,property" first picks
    ''' a sub-object such as Font or Interior on both sides.
    ''' </summary>
    Public Function Compare71(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim ok As Boolean = False
        Try

            For i As Integer = 11 To (_StrScore.Length - 1)
                Dim item As String = ""

                Dim ob1 As Object

                Dim ob2 As Object


                If _StrScore(i).IndexOf(",") = -1 Then
                    propertyName = getPropertyName(_StrScore(i))
                    Dim v1 As String = CStr(get_value(o2)) '行動檔案內容
                    Dim v2 As String = CStr(get_value(o1)) '原初試算表

                    If Not v1 = v2 Then
                        ok = False
                        Compare71 = ok
                        Exit Function
                    End If
                Else
                    Dim ob As String = _StrScore(i).Trim

                    Dim a() As String = ob.Split(",")
                    Dim objName As String = a(0)
                    propertyName = getPropertyName(a(1))

                    ' ob1 and ob2 are declared inside the loop without an initializer, so a name
                    ' matching no Case keeps the objects from the previous iteration (Nothing on
                    ' the first).
                    Select Case objName
                        Case "字型"
                            ob1 = o2.font
                            ob2 = o1.font
                        Case "填滿"
                            ob1 = o2.interior
                            ob2 = o1.interior
                        Case "圖示條件數" '圖示條件
                            ob1 = o2.IconCriteria
                            ob2 = o1.IconCriteria
                        Case "色階條件數" '色階條件
                            ob1 = o2.ColorScaleCriteria
                            ob2 = o1.ColorScaleCriteria
                        Case "資料條"
                            ob1 = o2.BarColor
                            ob2 = o1.BarColor
                        Case "格式顏色"
                            ob1 = o2.FormatColor
                            ob2 = o1.FormatColor
                        Case Else

                    End Select
                    ' For the formula key, a(1) holds fragments joined by "^". Each fragment must
                    ' occur in o2's value, and o1 is not read. For example "SUM^A1" passes for
                    ' "=SUM(A1:A3)". An empty fragment always passes, since IndexOf("") returns 0.
                    If objName = "公式1" Then
                        propertyName = getPropertyName(objName)
                        Dim ff() As String = a(1).Split("^")
                        Dim v1 As String = CStr(get_value(o2)) '行動檔案內容
                        For j As Integer = 0 To ff.Length - 1
                            If Not v1.IndexOf(ff(j)) <> -1 Then
                                ok = False
                                Compare71 = ok
                                Exit Function
                            End If
                        Next
                    Else
                        Dim v1 As String = CStr(get_value(ob1)) '行動檔案內容
                        Dim v2 As String = CStr(get_value(ob2)) '原初試算表

                        If Not v1 = v2 Then
                            ok = False
                            Compare71 = ok
                            Exit Function
                        End If
                    End If


                End If


            Next
            ' Reached only after every entry matched, so a _StrScore with 11 or fewer elements
            ' gives True.
            ok = True
            Compare71 = ok
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            ok = False
            Compare71 = ok
        End Try
    End Function
    Public Function Compare9(ByVal o1 As Object) As Boolean
        Dim ok As Boolean = False
        Try
            ' The password is the last element of _StrScore. Success simply means Unprotect raised
            ' no error; a wrong password raises and lands in the Catch.
            o1.unprotect(Convert.ToString(_StrScore(_StrScore.Length - 1)))
            ok = True
            _Log.WriteLine(num & objectStr & ":=正確")
            Compare9 = True
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            ok = False
            Compare9 = ok
        End Try
    End Function

    Public Function Compare10() As Boolean
        Dim ok As Boolean = False
        Try
            Dim xlFileFrom As String = _currentFile


            ' Every "xlsx" in the name is replaced. Both workbooks must be open in _ex under those
            ' exact names, or the lookup throws and the result is False.
            Dim xlFileTos As String = _currentFile.Replace("xlsx", "xxxx")
            Dim canfind As Boolean
            Dim chartObj1 = _ex.Workbooks(xlFileFrom).Sheets(sheetName).Shapes
            Dim chartObj2 = _ex.Workbooks(xlFileTos).Sheets(sheetName).Shapes

            ' cellAddress is "row:…,column:…", each part "from:to". For example, "3:9,2:5"
            ' checks shapes whose top-left cell lies in rows 3 to 9 and columns 2 to 5.
            Dim b() As String = cellAddress.Split(",")
            Dim c As String = b(0)
            Dim cc As String = b(1)
            Dim aa() As String = b(0).Split(":")
            Dim ba() As String = b(1).Split(":")
            ' xx..bx bound the rows and yy..by the columns, both ends inclusive.
            Dim xx As Integer = Convert.ToInt32(aa(0))
            Dim bx As Integer = Convert.ToInt32(aa(1))

            Dim yy As Integer = Convert.ToInt32(ba(0))
            Dim by As Integer = Convert.ToInt32(ba(1))

            ' Only shapes in the "xxxx" workbook inside that block are checked. Each
            ' needs a shape in _currentFile with an equal property value and the same top-left
            ' and bottom-right cells.
            For Each co As Object In chartObj2
                If Convert.ToInt32(co.TopLeftCell.Row) >= xx And Convert.ToInt32(co.TopLeftCell.Column) >= yy _
                And Convert.ToInt32(co.TopLeftCell.Row) <= bx And Convert.ToInt32(co.TopLeftCell.Column) <= by Then


                    ' The property named by propertyName is read through CallByName. A Nothing
                    ' result makes ToString throw, giving False.
                    Dim value1 As String = (Microsoft.VisualBasic.CallByName(co, propertyName, CallType.Get)).ToString
                    canfind = False
                    For Each ch As Object In chartObj1
                        Dim value2 As String = (Microsoft.VisualBasic.CallByName(ch, propertyName, CallType.Get)).ToString

                        If value1 = value2 Then

                            ' A match needs an equal value and identical top-left and bottom-right
                            ' cells. Matched shapes are not removed, so several shapes can match
                            ' the same shape in _currentFile.
                            If (ch.TopLeftCell.Row = co.TopLeftCell.Row And ch.TopLeftCell.Column = co.TopLeftCell.Column) And ch.BottomRightCell.Column = co.BottomRightCell.Column And ch.BottomRightCell.row = co.BottomRightCell.row Then

                                canfind = True
                                Exit For

                            End If
                        End If

                    Next
                    ' The first shape without a match ends the check with False. Shapes outside
                    ' the block are ignored, so an empty block gives True.
                    If Not canfind Then


                        ok = False

                        _Log.WriteLine(num & objectStr & ":=正確")
                        Compare10 = ok
                        Exit Function

                    End If
                End If
            Next

            ok = True
            Compare10 = ok
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            ok = False
            Compare10 = ok
        End Try
    End Function
    Public Function Compare11(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim ok As Boolean = False
        Try
            ' Lengths are compared first, so the element loop never indexes past the shorter
            ' array. The property is re-read through CallByName on every access.
            If Microsoft.VisualBasic.CallByName(o1, propertyName, CallType.Get).Length <> Microsoft.VisualBasic.CallByName(o2, propertyName, CallType.Get).Length Then
                ok = False
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=陣列長度錯誤")
                Compare11 = ok
                Exit Function
            End If
            Dim j As Integer = 0
            ' Indexes run from 1 through Length. For a length of 3 this compares elements 1, 2 and
            ' 3 of each array by their string forms.
            For j = 1 To Microsoft.VisualBasic.CallByName(o1, propertyName, CallType.Get).Length
                If Not Microsoft.VisualBasic.CallByName(o1, propertyName, CallType.Get)(j).ToString = Microsoft.VisualBasic.CallByName(o2, propertyName, CallType.Get)(j).ToString Then
                    ok = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=找不到" & Microsoft.VisualBasic.CallByName(o1, propertyName, CallType.Get)(j))
                    Compare11 = ok
                    Exit Function
                End If
            Next


            ok = True
            _Log.WriteLine(num & objectStr & ":=正確")

            Compare11 = ok
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            ok = False
            Compare11 = ok
        End Try
    End Function

End Class
