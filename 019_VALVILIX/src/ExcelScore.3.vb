' Checks an Excel workbook against expected answers from _StrScore, writing every outcome to _Log
' and returning True or False. Compare5 searches sheet sheetName for a shape whose get_value text
' and top-left cell match o2. Compare6 tests a collection's items against _StrScore(10), by exact
' text or by required substrings. Both log any exception with num and return False.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class ExcelScore



   Public Function Compare5(ByVal o1 As Object, ByVal o2 As Object) As Boolean


       Dim bReturn As Boolean = False
       Dim searchTitle As String
       searchTitle = _StrScore(9).Trim
       Try
           ' Only this title is handled; any other trimmed _StrScore(9) skips the search, so the
           ' function returns False.
           If searchTitle = "儲存格" Then

               Dim l1 As Integer
               Dim c1 As Integer
               Dim i As Integer
               Dim iIndexO1 As Integer


               l1 = o2.topleftcell.row
               c1 = o2.topleftcell.column

               Dim value2 As String
               Dim value1 As String
               value1 = ""
               value2 = get_value(o2)

               ' The workbook is chosen by the file name after the last backslash of _sXlsxFile.
               ' Shapes are indexed from 1, and o1 is overwritten, so the value passed in is
               ' ignored.
               For i = 1 To _ex.Workbooks(_sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)).Sheets(sheetName).shapes.count
                   o1 = _ex.Workbooks(_sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)).Sheets(sheetName).shapes(i)

                   value1 = get_value(o1)

                   If value1 = value2 Then
                       iIndexO1 = o1.topleftcell.row
                       Dim iIndexO11 As Integer = o1.topleftcell.column
                       ' A shape matches only if its text is equal and it is anchored at o2's row
                       ' and column.
                       If iIndexO1 = l1 And iIndexO11 = c1 Then


                           _Log.WriteLine(num & objectStr & "." & propertyName & "=" & value1 & " ; " & objectStr & "." & propertyName & "=" & value2)
                           bReturn = True
                           Return bReturn
                       End If
                   End If

               Next
               ' Reached only when no shape matched; the function then returns False.
               _Log.WriteLine(num & ":" & propertyName & "錯誤 :找不到" & value2)
               bReturn = False
           Else

           End If
       Catch ex As Exception
           _Log.WriteLine(num & " error =>" & ex.Message)
           bReturn = False

           Return bReturn
       End Try
   End Function

   Public Function Compare6(ByVal o1 As Object) As Boolean
       Dim bReturn As Boolean = False
       Dim value2 As String
       Dim value1 As Object
       Dim value As String

       Try
           value2 = _StrScore(10)

           ' Text before the first "^" is skipped. For example, "x^ab^cd" needs both "ab" and "cd"
           ' in every item's value, and the first miss fails. An empty o1 passes.
           If value2.IndexOf("^") > -1 Then
               Dim strTem() As String = value2.Split("^")
               For Each value1 In o1
                   value = get_value(value1)
                   Dim i As Integer = 0
                   For i = 1 To strTem.Length - 1

                       If value.IndexOf(strTem(i)) = -1 Then
                           bReturn = False
                           _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & value & " 找不到; " & strTem(i))
                           Return bReturn
                       End If

                   Next
               Next

               bReturn = True
               _Log.WriteLine(num & objectStr & "." & propertyName & "=" & value)
               Return bReturn
           Else
               ' Without a caret, one item whose value equals value2 exactly is enough.
               bReturn = False

               System.Threading.Thread.Sleep(600)
               For Each value1 In o1
                   value = get_value(value1)

                   If value = value2 Then
                       bReturn = True
                       _Log.WriteLine(num & objectStr & "." & propertyName & "=" & value)
                       Return bReturn
                   End If
               Next

               ' value holds the last item's text, or Nothing if o1 was empty.
               _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & value & " 找不到; " & value2)
               Return bReturn
           End If
       Catch ex As Exception
           _Log.WriteLine(num & " error =>" & ex.Message)
           bReturn = False
       End Try
         Return bReturn
   End Function
 End Class
