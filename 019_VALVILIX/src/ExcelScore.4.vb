' Checks whether a worksheet cell has a conditional format of a requested kind that Compare71
' accepts when compared with o2. Compare7 reads the kind from the comma-separated objectStr. It
' then gets the cell in sheetName of workbook _currentFile at the row and column of o2Range and
' walks that cell's FormatConditions, keeping only those of the matching Excel type. Each kept
' condition is passed to Compare71, or for icon sets and color scales each of its parts is, and
' the first True is logged as correct and returned. When nothing matches or any step throws, a
' not-found line prefixed with error is logged.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

Partial Public Class ExcelScore


    ''' <summary>
    ''' Returns True only when Compare71 accepts some candidate; num and objectStr prefix every log
    ''' line, so the same key marks the check in both correct and not-found entries.
    ''' </summary>
    Public Function Compare7(ByVal o2 As Object, o2Range As Object) As Boolean
        Dim result As Boolean = False
        ' Only the first two segments are read; for example "儲存格,格式化條件" selects cell-value rules.
        ' A string holding only "儲存格" makes ObjectArray(1) throw, which the Catch turns into a
        ' not-found result.
        Dim ObjectArray() As String = objectStr.Split(",")


        Try
            Select Case ObjectArray(0)
                '7.儲存格-格式化運算條件
                Case "儲存格"
                    Select Case ObjectArray(1)
                        Case "格式化運算條件"

                            ' Only the row and column of o2Range are used; the cell itself is
                            ' fetched again from sheetName in the workbook _currentFile.
                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.FormatConditions
                            result = False
                            For Each item In d
                                ' Type 2 is Excel's xlExpression, formula-based rules; other
                                ' conditions on the same cell are skipped.
                                If item.type = 2 Then
                                    result = Compare71(item, o2)
                                    If result = True Then
                                        _Log.WriteLine(num + objectStr + ":=" + "正確")
                                        Return result
                                    End If
                                End If
                            Next
                            '格式化條件
                        Case "格式化條件"

                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.FormatConditions
                            result = False
                            For Each item In d
                                ' Type 1 is xlCellValue, rules that compare the cell's value.
                                If item.type = 1 Then
                                    result = Compare71(item, o2)
                                    If result = True Then
                                        _Log.WriteLine(num + objectStr + ":=" + "正確")
                                        Return result
                                    End If
                                End If
                            Next
                            '格式化資料條
                        Case "格式化資料條"

                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.FormatConditions
                            result = False
                            ' FormatConditions is indexed from 1, so the loop runs from 1 to
                            ' Count; type 4 is xlDatabar.
                            For i = 1 To d.Count
                                If d(i).type = 4 Then
                                    result = Compare71(d(i), o2)
                                    If result = True Then
                                        _Log.WriteLine(num + objectStr + ":=" + "正確")
                                        Return result
                                    End If
                                End If
                            Next
                        Case "格式化圖示條件1"

                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.FormatConditions
                            result = False
                            Dim ppropoertyName As String = propertyName
                            ppropoertyName = getPropertyName(ppropoertyName)
                            For i = 1 To d.Count
                                ' Type 6 is xlIconSets. The IconSet is compared first, then each
                                ' of its icons; the first result remains only when the set has no
                                ' icons, since the inner loop replaces it.
                                If d(i).Type = 6 Then
                                    result = Compare71(d(i).IconSet, o2)
                                    For j = 1 To d(i).IconSet.Count
                                        result = Compare71(d(i).IconSet(j), o2)
                                        If result = True Then
                                            _Log.WriteLine(num + objectStr + ":=" + "正確")
                                            Return result
                                        End If
                                    Next
                                End If

                            Next

                        Case "格式化圖示條件"

                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.FormatConditions
                            result = False
                            Dim ppropoertyName As String = propertyName
                            ppropoertyName = getPropertyName(ppropoertyName)
                            For i = 1 To d.Count
                                If d(i).Type = 6 Then
                                    ' Here the icon criteria of the set are compared rather than
                                    ' the icons, one at a time.
                                    For j = 1 To d(i).IconCriteria.Count
                                        result = Compare71(d(i).IconCriteria(j), o2)
                                        If result = True Then
                                            _Log.WriteLine(num + objectStr + ":=" + "正確")
                                            Return result
                                        End If
                                    Next


                                End If

                            Next
                        Case "格式化色階條件"

                            Dim b = _ex.Workbooks(_currentFile).Sheets(sheetName)
                            Dim c = b.cells(o2Range.row, o2Range.column)
                            Dim d As Excel.FormatConditions = c.formatconditions
                            result = False
                            For Each item In d
                                If item.type = 3 Then
                                    ' Type 3 is xlColorScale; each of its criteria, one per color
                                    ' stop, goes to Compare71 on its own.
                                    For Each item1 In item.ColorScaleCriteria
                                        result = Compare71(item1, o2)

                                        If result = True Then
                                            _Log.WriteLine(num + objectStr + ":=" + "正確")
                                            Return result
                                        End If
                                    Next


                                End If
                            Next


                    End Select
            End Select


            ' Reached when the segments match no case, the cell has no condition of the wanted
            ' type, or no candidate was accepted.
            _Log.WriteLine("error" + num + objectStr + ":=" + "找不到")
            Return result
        Catch ex As Exception
            ' Any COM or indexing failure, such as an unknown sheet name, is logged the same way
            ' as a miss, so the log does not tell the two apart.
            _Log.WriteLine("error" + num + objectStr + ":=" + "找不到")
            Return False
        End Try


    End Function



End Class
