' Compares properties of two late-bound Excel objects, chart data labels, category names and a
' saved file's size, and holds helpers for counting cells in a range and closing open workbooks.
' Each comparer reads the instance fields propertyName, objectStr, num, sheetName and cellAddress,
' so these must be set before the call. Each comparer writes one result line to _Log and returns
' True or False; exceptions are caught and logged, so a call does not throw. _StrScore supplies
' the parameters: a category count at index 9, "^"-separated token lists, and file size bounds in
' its last entries.
Imports Microsoft.Office.Interop

Partial Public Class CSFEXCEL2016

    ''' <summary>
    ''' Counts the cells in a range written as "A1:B3", with columns of one or two letters. Input
    ''' without a colon leaves s(1) out of range, and this throws because nothing here catches it.
    ''' </summary>
    Public Function getCells(src As String) As Integer
        Dim s() As String = src.Split(":")
        Dim s1 As String
        Dim s2 As String

        ' The column part is taken as one letter when the second character is a digit and as two
        ' letters otherwise, so "A1" gives "A" and "AB12" gives "AB".
        If IsNumeric(s(0).Substring(1, 1).ToLower) And IsNumeric(s(1).Substring(1, 1).ToLower) Then

            s1 = s(0).Substring(0, 1)
            s2 = s(1).Substring(0, 1)
        ElseIf IsNumeric(s(0).Substring(1, 1).ToLower) And Not IsNumeric(s(1).Substring(1, 1).ToLower) Then

            s1 = s(0).Substring(0, 1)
            s2 = s(1).Substring(0, 2)
        ElseIf Not IsNumeric(s(0).Substring(1, 1).ToLower) And Not IsNumeric(s(1).Substring(1, 1).ToLower) Then

            s1 = s(0).Substring(0, 2)
            s2 = s(1).Substring(0, 2)
        End If


        Dim res As Integer

        ' When both ends share a column, the count is only the row span, e.g. "A1:A5" gives 5 - 1
        ' + 1 = 5, and "AB1:AB5" reads the rows from character 2 on.
        If s1 = s2 Then
            If IsNumeric(s(0).Substring(1, 1).ToLower) And IsNumeric(s(0).Substring(1, 1).ToLower) Then

                res = Convert.ToInt32(s(1).Substring(1)) - Convert.ToInt32(s(0).Substring(1)) + 1
            ElseIf IsNumeric(s(0).Substring(1, 1).ToLower) And Not IsNumeric(s(0).Substring(1, 1).ToLower) Then

                res = Convert.ToInt32(s(1).Substring(1)) - Convert.ToInt32(s(0).Substring(2)) + 1
            ElseIf Not IsNumeric(s(0).Substring(1, 1).ToLower) And Not IsNumeric(s(0).Substring(1, 1).ToLower) Then

                res = Convert.ToInt32(s(1).Substring(2)) - Convert.ToInt32(s(0).Substring(2)) + 1
            End If
        Else
            Dim res1 As Integer

            ' Different columns: width from column numbers times height in rows, so "A1:B3" gives
            ' (2 - 1 + 1) * (3 - 1 + 1) = 6.
            res1 = colNum(s2) - colNum(s1) + 1

            If res1 < 0 Then
                res1 = 0 - res1
            End If

            Dim res2 As Integer
            ' The row number starts after the column letters, so "AA2:AC4" gives columns 29 - 27 +
            ' 1 = 3 and rows 4 - 2 + 1 = 3, which is 9 cells.
            res2 = Convert.ToInt32(s(1).Substring(s2.Length)) - Convert.ToInt32(s(0).Substring(s1.Length)) + 1

            If res2 < 0 Then
                res2 = 0 - res2
            End If
            res = res1 * res2
        End If

        If res < 0 Then
            res = 0 - res
        End If

        getCells = res

    End Function

    ''' <summary>
    ''' Turns column letters into a 1-based column number in base 26, ignoring case: "a" is 1, "z"
    ''' is 26 and "ab" is 1 * 26 + 2 = 28. Only letters give meaningful results.
    ''' </summary>
    Public Shared Function colNum(c As String) As Integer
        Dim n As Integer = 0
        For Each ch As Char In c.ToLower
            n = n * 26 + (Asc(ch) - Asc("a"c) + 1)
        Next
        Return n
    End Function

    ''' <summary>
    ''' Closes every open workbook in the Excel instance _ex without saving changes, because Close
    ''' is called with False.
    ''' </summary>
    Public Sub closeWorkbook()

        Dim i As Integer = 0
        i = _ex.Workbooks.Count

        ' The loop counts down from Count because closing a workbook removes it from the
        ' collection and shifts later indexes; counting up would skip workbooks or run past the
        ' end.
        While i >= 1
            _ex.Workbooks.Item(i).Close(False)
            i -= 1
        End While


    End Sub

    ''' <summary>
    ''' Joins the first N CategoryNames entries of each object, with N read from _StrScore(9), and
    ''' succeeds when the joined strings match ignoring case.
    ''' </summary>
    Public Function Compare13(o1 As Object, o2 As Object) As Boolean

        Dim res As Boolean = False

        Dim tcategory As String = ""
        Dim acategory As String = ""

        Try
            ' If _StrScore(9) is not numeric, or either object has fewer than N categories, the
            ' exception path logs the error and returns False.
            For i = 1 To Convert.ToInt32(_StrScore(9))
                tcategory = tcategory & CallByName(o1, "CategoryNames", CallType.Get)(i).ToString
                acategory = acategory & CallByName(o2, "CategoryNames", CallType.Get)(i).ToString
            Next

            If tcategory.ToLower = acategory.ToLower Then
                res = True
                _Log.WriteLine(num & objectStr & "." & propertyName & "=" & tcategory & " ; " & objectStr & "." & propertyName & "=" & acategory)
            Else
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & tcategory & " ; " & objectStr & "." & propertyName & "=" & acategory)
            End If

            Compare13 = res

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Compare13 = res
        End Try

    End Function

    ''' <summary>
    ''' Checks that each data point of each series has the same data label state on both objects
    ''' and, where labels exist, the same label text ignoring case.
    ''' </summary>
    Public Function Compare14(o1 As Object, o2 As Object) As Boolean

        Try
            ' Series and point counts come from o2 only. If o1 has fewer series or points, the
            ' indexing throws and the result is False; extra series or points on o1 are not
            ' checked.
            For i = 1 To o2.SeriesCollection.Count

                For j = 1 To o2.SeriesCollection(i).points.Count

                    Dim s1, s2 As Object
                    s1 = o2.SeriesCollection(i).points(j)
                    s2 = o1.SeriesCollection(i).points(j)

                    ' These two tests together reject any point where only one of the two objects
                    ' shows a label.
                    If s1.HasDataLabel.ToString.ToLower = "false" And s2.HasDataLabel.ToString.ToLower = "true" Then
                        _Log.WriteLine(num & " error =>" & "HasDataLabel not correct.")
                        Return False
                    End If

                    If s1.HasDataLabel.ToString.ToLower = "true" And s2.HasDataLabel.ToString.ToLower = "false" Then
                        _Log.WriteLine(num & " error =>" & "HasDataLabel not correct.")
                        Return False
                    End If

                    ' Label text is compared only when both have labels, because the tests above
                    ' have already returned on a mismatch.
                    If s1.HasDataLabel.ToString.ToLower = "true" Then
                        Dim t1 As String = s1.DataLabel.Text.ToString.ToLower
                        If s2.DataLabel.Text.ToString.ToLower <> t1 Then
                            _Log.WriteLine(num & " error =>" & "DataLabel.Text not correct.")
                            Return False
                        End If
                    End If

                Next
            Next
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try

        _Log.WriteLine(num & " is correct.")
        Return True

    End Function

    ''' <summary>
    ''' Compares one property, named by propertyName, on both objects, either trimmed and ignoring
    ''' case (SCase False) or exactly as returned (SCase True).
    ''' </summary>
    Public Function Compare1(o1 As Object, o2 As Object, SCase As Boolean) As Boolean

        Dim res As Boolean = False
        Dim src As String = ""
        Dim dst As String = ""

        Try
            ' For FilterMode, the sheet and cell A1 are activated in workbook 2 and then in
            ' workbook 1, so workbook 1 is active when the property is read.
            If propertyName = "FilterMode" Then
                _ex.Workbooks(2).Sheets(sheetName).Activate()
                _ex.Workbooks(2).Sheets(sheetName).Range("A1").Activate()
                _ex.Workbooks(1).Sheets(sheetName).Activate()
                _ex.Workbooks(1).Sheets(sheetName).Range("A1").Activate()
            End If

            If CallByName(o1, propertyName, CallType.Get) IsNot Nothing Then
                src = CallByName(o1, propertyName, CallType.Get).ToString.Trim.ToLower
            End If

            If CallByName(o2, propertyName, CallType.Get) IsNot Nothing Then
                dst = CallByName(o2, propertyName, CallType.Get).ToString.Trim.ToLower
            End If

            ' For any property other than Text, an empty or missing value on o2 counts as a match
            ' and returns True without a log line.
            If propertyName <> "Text" Then
                If dst Is Nothing Or dst = "" Then
                    Compare1 = True
                    Exit Function
                End If
            End If

            If SCase = False Then
                If src.ToLower = dst.ToLower Then
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                Else
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                End If
            Else
                ' In case-sensitive mode the raw values are read again without Trim, so leading or
                ' trailing spaces count. A Nothing value makes ToString throw, and the result is
                ' False.
                src = CallByName(o1, propertyName, CallType.Get).ToString
                dst = CallByName(o2, propertyName, CallType.Get).ToString

                If String.CompareOrdinal(src, dst) <> 0 Then
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                Else
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                End If
            End If

            Compare1 = res

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Compare1 = res
        End Try

    End Function

    ''' <summary>
    ''' Compares one property only when both values have the same runtime type name, so a Double 1
    ''' and a String "1" do not match.
    ''' </summary>
    Public Function Compare12(o1 As Object, o2 As Object) As Boolean

        Dim res As Boolean = False
        Dim src As String = ""
        Dim dst As String = ""
        Dim typeSrc As String = ""
        Dim typeDst As String = ""

        Try
            If CallByName(o1, propertyName, CallType.Get) IsNot Nothing Then
                typeSrc = TypeName(CallByName(o1, propertyName, CallType.Get))
            End If

            If CallByName(o2, propertyName, CallType.Get) IsNot Nothing Then
                typeDst = TypeName(CallByName(o2, propertyName, CallType.Get))
            End If

            ' Different type names leave res False and write no log line. If both values are
            ' Nothing, both names are empty, ToString throws, and the exception path returns
            ' False.
            If typeSrc = typeDst Then
                src = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                dst = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

                If src = dst Then
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                Else
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & src & " ; " & objectStr & "." & propertyName & "=" & dst)
                End If
            End If

            Compare12 = res

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Compare12 = res
        End Try

    End Function

    ''' <summary>
    ''' Returns the first index from 9 upward whose _StrScore entry contains "^". If no entry does,
    ''' it returns the default 0, and callers treat 0 as not found.
    ''' </summary>
    Public Function getStart() As Integer
        Dim i As Integer
        For i = 9 To _StrScore.Length - 1

            If _StrScore(i).IndexOf("^") > -1 Then
                getStart = i
                Exit For
            End If

        Next
    End Function

    ''' <summary>
    ''' Checks o1's property text, in lower case, against a "^"-separated token list. With
    ''' check_exist every token must appear as a substring; without it, no token may appear.
    ''' </summary>
    Public Function Compare2(o1 As Object, o2 As Object, compareSrc As Boolean, check_exist As Boolean) As Boolean

        Dim res As Boolean = False

        Try
            Dim tstr As String = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
            Dim astr As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Dim LogicColor As Integer = getStart()

            ' With no "^" entry found, the last _StrScore entry is used, and Split turns it into a
            ' single token.
            If LogicColor = 0 Then
                LogicColor = _StrScore.Length - 1
            End If

            Dim str() As String = _StrScore(LogicColor).Split("^")

            For i = 0 To str.Length - 1

                ' Example: with the tokens "red^bold" and the text "bold red", check_exist True
                ' passes; check_exist False fails on "red".
                If check_exist = True Then
                    If tstr.IndexOf(str(i).ToLower) = -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & tstr & " ; " & str(i) & " not found.")
                        Return res
                    End If
                Else
                    If tstr.IndexOf(str(i).ToLower) > -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & tstr & " ; " & str(i) & " is found.")
                        Return res
                    End If
                End If

            Next

            ' compareSrc also requires both objects' Value, as text, to be equal with VB's <>
            ' operator, regardless of the token checks.
            If compareSrc Then
                Dim s1 As String = CallByName(o1, "Value", CallType.Get).ToString
                Dim s2 As String = CallByName(o2, "Value", CallType.Get).ToString
                If s1 <> s2 Then
                    res = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & s1 & " ; " & objectStr & "." & propertyName & "=" & s2)
                    Return res
                End If
            End If

            res = True
            _Log.WriteLine(num & objectStr & "." & propertyName & "=" & tstr & " ; " & objectStr & "." & propertyName & "=" & astr)

            Return res

        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
            Return res

        End Try

    End Function

    ''' <summary>
    ''' Works like Compare2, except that with check_exist each found token is removed from the text
    ''' before the next token is tested.
    ''' </summary>
    Public Function Compare15(o1 As Object, o2 As Object, compareSrc As Boolean, check_exist As Boolean) As Boolean

        Dim res As Boolean = False

        Try
            Dim tstr As String = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
            Dim astr As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Dim LogicColor As Integer = getStart()

            If LogicColor = 0 Then
                LogicColor = _StrScore.Length - 1
            End If

            Dim str() As String = _StrScore(LogicColor).Split("^")

            For i = 0 To str.Length - 1

                If check_exist = True Then

                    If tstr.IndexOf(str(i).ToLower) = -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & tstr & " ; " & str(i) & " not found.")
                        Return res
                    Else
                        ' Replace removes every occurrence, so tokens "ab^b" on "abc" fail here
                        ' although Compare2 passes them, and a repeated token always fails. On
                        ' success the log shows the stripped text.
                        tstr = tstr.Replace(str(i).ToLower, "")
                    End If
                Else
                    If tstr.IndexOf(str(i).ToLower) > -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & tstr & " ; " & str(i) & " is found.")
                        Return res
                    End If
                End If

            Next

            If compareSrc Then
                Dim s1 As String = CallByName(o1, "Value", CallType.Get).ToString
                Dim s2 As String = CallByName(o2, "Value", CallType.Get).ToString
                If s1 <> s2 Then
                    res = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & s1 & " ; " & objectStr & "." & propertyName & "=" & s2)
                    Return res
                End If
            End If

            res = True
            _Log.WriteLine(num & objectStr & "." & propertyName & "=" & tstr & " ; " & objectStr & "." & propertyName & "=" & astr)

            Return res

        Catch ex As Exception

            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
            Return res

        End Try

    End Function

    ''' <summary>
    ''' Checks that a file exists under _sXlsxPath and that its size in bytes falls within bounds
    ''' taken from the end of _StrScore.
    ''' </summary>
    Public Function Compare16(sFile As String) As Boolean

        ' Dir returns an empty string when no file matches the path, which is logged as not found.
        If Dir(_sXlsxPath & "\" & sFile) = "" Then
            _Log.WriteLine(num & "error.not found" & _sXlsxPath & "\" & sFile)
            Return False
        End If

        Dim infoReader As System.IO.FileInfo
        infoReader = New System.IO.FileInfo(_sXlsxPath & "\" & sFile)

        Try

            ' With 8 or more entries, the size must lie strictly between base and base plus range,
            ' where base is the second-to-last entry and range is the last: "10000" and "500"
            ' accept 10001 to 10499 bytes.
            If _StrScore.Count >= 8 Then
                If infoReader.Length > Convert.ToInt32(_StrScore(_StrScore.Length - 2)) And infoReader.Length < Convert.ToInt32(_StrScore(_StrScore.Length - 2)) + Convert.ToInt32(_StrScore(_StrScore.Length - 1)) Then
                    _Log.WriteLine(num & "正確")
                    Return True
                Else
                    _Log.WriteLine(num & "error，file size is not correct")
                    Return False
                End If
            Else
                ' With fewer entries, the last entry is only a strict lower bound. A non-numeric
                ' entry throws in Convert.ToInt32 and gives False through the exception path.
                If infoReader.Length > Convert.ToInt32(_StrScore(_StrScore.Length - 1)) Then
                    _Log.WriteLine(num & "正確")
                    Return True
                Else
                    _Log.WriteLine(num & "error，file size is not correct")
                    Return False
                End If
            End If

        Catch ex As Exception
            _Log.WriteLine(num & "error")
            Return False
        End Try

    End Function

End Class
