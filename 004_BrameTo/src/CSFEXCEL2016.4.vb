' Checks whether a cell's conditional formatting holds a rule that Compare71 accepts against o2.
' Compare7 splits objectStr on commas, requires the first token to be "cell", and uses the second
' token to pick which kind of format condition to scan on the cell at o2Range's row and column, in
' sheet sheetName of workbook _currentFile. Each candidate condition, or each of its icons, icon
' criteria or colour-scale criteria, goes to Compare71 with o2. The first True ends the search and
' writes a success line to _Log. Every other outcome, including an exception, writes an
' error-prefixed line and returns False.
Imports Microsoft.Office.Interop
Partial Public Class CSFEXCEL2016
    ''' <summary>
    ''' 比对单元格条件格式
    ''' </summary>
    Public Function Compare7(ByVal o2 As Object, ByVal o2Range As Object) As Boolean
        Dim isOk As Boolean
        Dim FormatConditions As Object
        Dim arrObj() As String
        ' "cell,format_top10" gives arrObj(0) = "cell" and arrObj(1) = "format_top10". A string
        ' with no comma has no arrObj(1), so reading it throws inside the Try and the result is
        ' False.
        arrObj = objectStr.Split(",")
        Dim i As Integer = 0
        ' Starting False lets a non-"cell" prefix, an unknown second token or a cell without a
        ' suitable condition all fall through to the error log.
        isOk = False
        Try
            If arrObj(0) = "cell" Then
                Select Case arrObj(1)
                    Case "format_cal_condition"
                        ' Conditions are walked in collection order and only those of type 2 are
                        ' checked. The first one Compare71 accepts returns at once, so later
                        ' conditions are never examined.
                        For Each FormatConditions In _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            If FormatConditions.type = 2 Then
                                isOk = Compare71(FormatConditions, o2)
                                If isOk Then
                                    _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                    Return isOk
                                End If
                            End If
                        Next

                    Case "format_condition" '单元格数据条件
                        For Each FormatConditions In _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            If FormatConditions.type = 1 Then
                                isOk = Compare71(FormatConditions, o2)
                                If isOk Then
                                    _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                    Return isOk
                                End If

                            End If
                        Next
                    Case "format_databar"
                        Dim conditions As Excel.FormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                        ' FormatConditions is indexed from 1 to Count. With no conditions, Count
                        ' is 0 and the body never runs.
                        For i = 1 To conditions.Count
                            If conditions(i).type = 4 Then
                                isOk = Compare71(conditions(i), o2)
                                If isOk Then
                                    _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                    Return isOk
                                End If

                            End If
                        Next
                    Case "format_icon_condition1"
                        Dim conditions As Excel.FormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                        getPropertyName(propertyName)
                        For i = 1 To conditions.Count
                            If conditions(i).Type = Excel.XlFormatConditionType.xlIconSetCondition Then
                                isOk = Compare71(conditions(i).IconSet, o2)
                                ' isOk is reassigned for each icon of the set, so only an icon
                                ' that Compare71 accepts ends the search with True.
                                For j As Integer = 1 To conditions(i).IconSet.Count
                                    isOk = Compare71(conditions(i).IconSet(j), o2)
                                    If isOk Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                        Return isOk
                                    End If
                                Next
                            End If
                        Next
                    Case "format_icon_condition"
                        Dim conditions As Excel.FormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                        getPropertyName(propertyName)
                        For i = 1 To conditions.Count
                            If conditions(i).Type = Excel.XlFormatConditionType.xlIconSetCondition Then
                                ' Here the IconCriteria of each icon-set condition are compared
                                ' one by one, rather than its icons.
                                For j As Integer = 1 To conditions(i).IconCriteria.Count
                                    isOk = Compare71(conditions(i).IconCriteria(j), o2)
                                    If isOk Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                        Return isOk
                                    End If
                                Next

                            End If

                        Next

                    Case "format_icon_condition2"
                        Dim conditions As Excel.FormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                        For i = 1 To conditions.Count

                            If conditions(i).Type = Excel.XlFormatConditionType.xlIconSetCondition Then

                                ' This case compares the icon-set condition object itself, not its
                                ' icons or criteria.
                                isOk = Compare71(conditions(i), o2)
                                If isOk Then
                                    _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                    Return isOk
                                End If
                            End If
                        Next

                    Case "format_color_condition"
                        For Each FormatConditions In _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).formatconditions
                            If FormatConditions.type = 3 Then
                                ' colorCriteria is declared implicitly by For Each. A match on any
                                ' single criterion of the colour scale is enough.
                                For Each colorCriteria In FormatConditions.ColorScaleCriteria
                                    isOk = Compare71(colorCriteria, o2)
                                    If isOk Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                        Return isOk
                                    End If
                                Next
                            End If
                        Next
                    Case "format_top10"
                        For Each FormatConditions In _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).formatconditions
                            If FormatConditions.type = 5 Then
                                isOk = Compare71(FormatConditions, o2)
                                If isOk Then
                                    _Log.WriteLine(num & objectStr & ":=" & utility.txt(8))
                                    Return isOk
                                End If
                            End If
                        Next
                End Select
            End If
            ' Reached when no case returned. The prefix was not "cell", the second token matched
            ' no case, or no condition passed.
            _Log.WriteLine("error" & num & objectStr & ":=" & utility.txt(7))
            Return isOk
        Catch ex As Exception

            ' Any exception, such as a missing second token, an absent workbook or sheet, or a
            ' property a condition lacks, logs the same line as a plain mismatch.
            _Log.WriteLine("error" & num & objectStr & ":=" & utility.txt(7))
            isOk = False
            Return isOk
        End Try

    End Function

End Class
