' Resolves a late-bound object from an open workbook, chosen by the class fields objectStr,
' propertyName, sheetType, sheetName and cellAddress together with the two arguments. getObject
' first turns the cell argument into a key string and sType into a workbook file name. It then
' walks from _ex.Workbooks down to the requested range, chart, table, pivot, shape or setting.
' Keys of the form "prefix,member" first fetch a parent object and then one of its members, and
' many branches read extra indexes or names from the shared _StrScore array. Callers must set
' those fields before each call, and some branches change the active sheet, the active cell or the
' oRange field as side effects. Any exception is logged and gives a Nothing result, the same
' result an unmatched key gives.
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop

Partial Public Class CSFEXCEL2016

    ''' <summary>
    ''' sType picks the workbook: 1 uses _currentFile as is, and 2 uses a derived name. When cell is
    ''' nonzero it replaces cellAddress as the key string cellAdd. Some branches then read cellAdd
    ''' as a 1-based position inside the range named by cellAddress, and others read it as a row,
    ''' column, shape, chart or table number. For example, cellAddress "B2:D4" with cell 5 resolves
    ''' a "cell" request to Range("B2:D4").cells(5). Excel counts those cells across rows first, so
    ''' the result is C3.
    ''' </summary>
    Function getObject(ByVal sType As Integer, Optional ByVal cell As Integer = 0) As Object
        ' tmpObject has no As clause, so it is an Object and every member used on it is resolved
        ' at run time. A misspelled or absent member therefore fails only when its branch runs,
        ' and the failure lands in the Catch.
        Dim _returnObject As Object, xlsFile As String, tmpObject
        Dim cellAdd As String
        ' A cell of 0, the default, means "use cellAddress as given", so cellAdd holds an address
        ' such as "A1:C3" or a name. Any nonzero cell, negative ones included, is turned into its
        ' digit string instead.
        If cell = 0 Then
            cellAdd = cellAddress
        Else
            ' cell.ToString gives plain digits, so 5 becomes "5", which later branches turn back
            ' into a number with Convert.ToInt32.
            cellAdd = cell.ToString
        End If

        ' Everything below runs inside one Try. A missing workbook, sheet, chart or index, a
        ' failed number conversion, or a _StrScore array that is too short all end in the same
        ' Catch and a Nothing result, and no exception reaches the caller.
        Try
            ' Starting from Nothing means that a key or member name matching no Case falls through
            ' to the final assignment and returns Nothing, and no error is logged.
            _returnObject = Nothing
            If sType = 1 Then
                ' sType 1 addresses the workbook whose name is held in _currentFile, unchanged.
                xlsFile = _currentFile
            ElseIf sType = 2 Then
                ' The sType 2 name swaps "xlsx" for the last four characters of _tag_file. For
                ' example, _currentFile "report.xlsx" and _tag_file "model.xlsm" give
                ' "report.xlsm", and Workbooks.Item finds only workbooks that are already open.
                ' Replace changes every "xlsx" in the name. A _tag_file shorter than four
                ' characters makes Substring throw, and that exception goes to the Catch.
                xlsFile = _currentFile.Replace("xlsx", _tag_file.Substring(_tag_file.Length - 4))
            End If
            ' The string "1" selects worksheet navigation through Sheets.Item(sheetName). The
            ' other branch, further down, handles chart sheets reached through
            ' Charts.Item(sheetName).
            If sheetType = "1" Then
                ' Plain keys are matched directly. Any key not listed, including every
                ' "prefix,member" key, drops to the Case Else that splits on the comma.
                Select Case objectStr
                    Case "cell"
                        Select Case propertyName
                            ' Under the "cell" object, propertyName is consulted only to single
                            ' out "cell_merge", and every other property name gets the range
                            ' itself. MergeArea gives the whole merged block containing the cell,
                            ' so a caller pointing at one cell of a merged region still reaches
                            ' its full extent.
                            Case "cell_merge"
                                _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAdd).MergeArea
                            Case Else
                                ' With a positive cell argument, cellAddress names the outer range
                                ' and cellAdd the position inside it. Without one, cellAdd is
                                ' itself the address.
                                If cell > 0 Then
                                    _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAddress).cells(Convert.ToInt32(cellAdd))
                                Else
                                    _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAdd)
                                End If
                        End Select
                    Case "row"
                        ' "row" and "column" convert cellAdd to a whole number, so the key must be
                        ' numeric, supplied either through the cell argument or through a
                        ' cellAddress such as "7". An address like "A7" fails Convert.ToInt32 and
                        ' yields Nothing.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).rows(Convert.ToInt32(cellAdd))
                    Case "cell_font"
                        ' This follows the same addressing rule as the plain "cell" key but
                        ' returns the Font object of the cell or range.
                        If cell > 0 Then
                            _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAddress).cells(Convert.ToInt32(cellAdd)).Font
                        Else
                            _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAdd).Font
                        End If
                    Case "slicercaches"
                        ' SlicerCaches and Names belong to the workbook, so these keys ignore
                        ' sheetName.
                        _returnObject = _ex.Workbooks.Item(xlsFile).SlicerCaches
                    Case "column"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).columns(Convert.ToInt32(cellAdd))
                    Case "name"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Names
                    Case "name1"
                        ' "name1" searches the workbook's Names one by one, starting at 1 because
                        ' the collection is 1-based. It looks for the first entry whose Name
                        ' equals cellAddress exactly as stored, and for sheet-scoped names the
                        ' stored text includes the sheet prefix.
                        For j = 1 To _ex.Workbooks.Item(xlsFile).Names.Count
                            If _ex.Workbooks.Item(xlsFile).Names(j).Name = cellAddress Then
                                ' The match is returned straight from here with Exit Function, the
                                ' one path that skips the shared assignment at the end. When no
                                ' name matches, the loop ends and Nothing is returned.
                                getObject = _ex.Workbooks.Item(xlsFile).Names(j)
                                Exit Function
                            End If
                        Next
                        _returnObject = Nothing

                    Case "shape"
                        ' Shapes are picked by their position in the sheet's Shapes collection,
                        ' counting from 1, not by name.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).shapes(Convert.ToInt32(cellAdd))
                    Case "workbook_name"
                        ' "workbook_name" reads a name by its position and "workbook_name1" reads
                        ' it by its text; both take cellAdd.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Names.Item(Convert.ToInt32(cellAdd))
                    Case "workbook_name1"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Names.Item(cellAdd)
                    Case "tables"
                        ' "tables" and "work_tables" both return the sheet's whole ListObjects
                        ' collection, for callers that count or iterate tables.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects
                    Case "table"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects(Convert.ToInt32(cellAdd))
                    Case "table_address"
                        ' "table_address" passes cellAdd to listobjects as a string, while "table"
                        ' and "table_style" convert it to a number. The resulting Range covers the
                        ' whole table, headers included.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects(cellAdd).Range
                    Case "table_style"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects(Convert.ToInt32(cellAdd)).TableStyle
                    Case "worksheet"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName)
                    Case "pivot_col_field"
                        ' The pivot keys use cellAddress directly, so the cell argument has no
                        ' effect on them. Every pivot key except "pivottable" works on the first
                        ' PivotTable of the sheet, and "pivottable" picks the table by the number
                        ' in cellAddress.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(1).ColumnFields(cellAddress)
                    Case "pivot_cub_field"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(1).CubeFields(Convert.ToString(cellAddress))
                    Case "pivottable"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(Convert.ToInt32(cellAddress))
                    Case "pivot_data_field"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(1).dataFields(cellAddress)
                    Case "pivot_style"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(1).TableStyle2
                    Case "window_sheet"
                        ' The sheet is activated before the window is fetched by number, so the
                        ' workbook's window then displays sheetName. This changes what the user
                        ' sees in Excel.
                        _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Activate()
                        _returnObject = _ex.Workbooks.Item(xlsFile).Windows.Item(Convert.ToInt32(cellAdd))
                    Case "window"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Windows.Item(Convert.ToInt32(cellAdd))
                    Case "work_table"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ListObjects.Item(Convert.ToInt32(cellAdd))
                    Case "work_table_name"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ListObjects.Item(Convert.ToString(cellAdd))
                    Case "work_page"
                        ' Tab is the sheet tab's own formatting, such as its color, rather than
                        ' anything on the sheet.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Tab
                    Case "work_tables"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ListObjects
                    Case "worktsheet_shape"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Shapes.Item(Convert.ToInt32(cellAdd))
                    Case "auto_filter"
                        ' Both auto filter keys first make the sheet and its A1 cell active, which
                        ' moves the user's selection. AutoFilter is Nothing when the sheet has no
                        ' filter, and that Nothing is returned as is.
                        _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Activate()
                        _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range("A1").Activate()
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).AutoFilter
                    Case "chart_c"
                        ' Chart object keys number the embedded charts by their position in
                        ' ChartObjects, starting at 1, using cellAdd.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).chart
                    Case "chart_group"
                        ' A second index, here the chart group number, comes from element 9 of
                        ' _StrScore, so the caller must have filled that array with at least ten
                        ' entries. A shorter array throws, and the result is Nothing.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).chart.ChartGroups(Convert.ToInt32(_StrScore(9)))
                    Case "chart_top_left"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).TopLeftCell
                    Case "chart_series"
                        ' "chart_series" always takes the first series of the chart.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).chart.seriescollection(1)
                    Case "chart_bottom_right"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).BottomRightCell
                    Case "chart_title"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.ChartTitle
                    Case "chart_title_font"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.ChartTitle.Format.TextFrame2.TextRange.Font
                    Case "chart_title_text"
                        ' Characters with only a start position covers the title from that
                        ' character to its end. For example, a start of 4 on "Total Sales" covers
                        ' "al Sales".
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.ChartTitle.Characters(Convert.ToInt32(_StrScore(9))).Font
                    Case "axes_y_title"
                        ' Axes(1) is the category axis and Axes(2) the value axis, following
                        ' Excel's axis type numbering.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(2).AxisTitle
                    Case "axes_y"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(2)
                    Case "axes_x"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(1)
                    Case "axes_y_master_line"
                        ' The gridline keys return the Border of the major gridlines, which is the
                        ' object that carries their color, weight and line style.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).chartobjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(2).MajorGridlines.Border
                    Case "axes_y_number_format"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).chartobjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(2).TickLabels
                    Case "chart_object"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).chartobjects.Item(Convert.ToInt32(cellAdd))
                    Case "axes_y_title_text"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(2).AxisTitle.Characters(Convert.ToInt32(_StrScore(9))).Font
                    Case "axes_x_title"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(1).AxisTitle
                    Case "axes_x_title_text"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(1).AxisTitle.Characters(Convert.ToInt32(_StrScore(9))).Font
                    Case "axes_x_master_line"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).chartobjects.Item(Convert.ToInt32(cellAdd)).Chart.Axes(1).MajorGridlines.Border
                    Case "chart_shadow"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd)).Chart.ChartArea.Format.Shadow
                    Case "pagesetup"
                        ' PageSetup holds the sheet's print settings; the "pagesetup" prefix
                        ' further down reaches single header items within it.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).PageSetup
                    Case Else
                        ' A compound key is split on its comma. For example, "cell,font" gives
                        ' arrCol(0) "cell", which picks the parent object, and arrCol(1) "font",
                        ' which picks its member. Any text after a second comma is ignored, and a
                        ' comma key whose prefix matches no Case returns Nothing.
                        If objectStr.IndexOf(",") > -1 Then
                            Dim arrCol() As String
                            arrCol = objectStr.Split(",")
                            Select Case arrCol(0)
                                Case "cell"
                                    ' The last entry of _StrScore can override the cell argument:
                                    ' when it is "All", the whole cellAddress range is used even
                                    ' though cell is positive. For example, cellAddress "A1:B2"
                                    ' with cell 3 and a last entry "Total" gives cells(3), which
                                    ' is A2. The same request with a last entry "All" gives all of
                                    ' A1:B2.
                                    If cell > 0 Then
                                        If _StrScore(_StrScore.Length - 1) <> "All" Then
                                            tmpObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAddress).cells(Convert.ToInt32(cellAdd))
                                        Else
                                            tmpObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAddress)
                                        End If
                                    Else
                                        tmpObject = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range(cellAdd)
                                    End If
                                    ' The resolved range is also kept in the shared oRange field.
                                    ' Other code reading oRange therefore sees the range of the
                                    ' latest "cell,..." request, even when the member name below
                                    ' matches nothing.
                                    oRange = tmpObject
                                    ' Activating the sheet is a side effect of every "cell,..."
                                    ' request and happens before any member is read.
                                    _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).activate
                                    Select Case arrCol(1)
                                        Case "font"
                                            _returnObject = tmpObject.font
                                        Case "character_font"
                                            ' "character_font" works on the range's top-left cell
                                            ' only. It takes the start position from element 9 and
                                            ' the length from element 10 of _StrScore, so a start
                                            ' of 3 with a length of 4 covers characters 3 through
                                            ' 6.
                                            _returnObject = tmpObject.Cells(1, 1).Characters(Convert.ToInt32(_StrScore(9)), Convert.ToInt32(_StrScore(10))).Font
                                        Case "validation"
                                            _returnObject = tmpObject.Validation
                                        Case "inline"
                                            ' "inline" maps to Interior, which is the fill of the
                                            ' cells.
                                            _returnObject = tmpObject.interior
                                        Case "hyperlink"
                                            _returnObject = tmpObject.hyperlinks(Convert.ToInt32(_StrScore(9)))
                                        Case "hyperlinks"
                                            _returnObject = tmpObject.hyperlinks
                                        Case "merge_area"
                                            _returnObject = tmpObject.MergeArea
                                        Case "border"
                                            _returnObject = tmpObject.borders
                                        Case "border_up"
                                            ' Border indexes follow Excel's numbering: 5 and 6 are
                                            ' the two diagonals, 7 to 10 are the left, top, bottom
                                            ' and right edges, and 11 and 12 are the inside
                                            ' vertical and horizontal lines.
                                            _returnObject = tmpObject.borders(6)
                                        Case "border_down"
                                            _returnObject = tmpObject.borders(5)
                                        Case "border_top"
                                            _returnObject = tmpObject.borders(8)
                                        Case "border_bottom"
                                            _returnObject = tmpObject.borders(9)
                                        Case "border_left"
                                            _returnObject = tmpObject.borders(7)
                                        Case "border_right"
                                            _returnObject = tmpObject.borders(10)
                                        Case "in_hor_border"
                                            _returnObject = tmpObject.borders(12)
                                        Case "in_ver_border"
                                            _returnObject = tmpObject.borders(11)
                                        Case "format_cal_condition"
                                            ' Several keys return the same FormatConditions item,
                                            ' picked by element 9 of _StrScore:
                                            ' "format_cal_condition", "format_condition",
                                            ' "format_top10", "format_icon_condition2" and
                                            ' "format_databar". These keys differ only in what the
                                            ' caller then reads from the item.
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                        Case "format_icon_condition2"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                        Case "format_condition"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                        Case "format_top10"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                        Case "format_condition_applyto"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).AppliesTo
                                        Case "format_condition_font"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).font
                                        Case "format_condition_fill"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).interior
                                        Case "format_icon_conditions"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).IconCriteria
                                        Case "format_icon_condition"
                                            ' Icon and color scale criteria take a second 1-based
                                            ' index from element 10 of _StrScore, so these keys
                                            ' need at least eleven entries in the array. A
                                            ' three-color scale, for example, has criteria 1 to 3.
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).IconCriteria(Convert.ToInt32(_StrScore(10)))
                                        Case "format_icon_condition1"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).IconSet
                                        Case "format_color_condition"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).ColorScaleCriteria(Convert.ToInt32(_StrScore(10)))
                                        Case "format_color_condition_formatcolor"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).ColorScaleCriteria(Convert.ToInt32(_StrScore(10))).FormatColor
                                        Case "format_conditions"
                                            _returnObject = tmpObject.FormatConditions
                                        Case "format_condition_icon"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).IconCriteria(Convert.ToInt32(_StrScore(10)))
                                        Case "format_databar"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9)))
                                        Case "format_condition_color"
                                            _returnObject = tmpObject.FormatConditions(Convert.ToInt32(_StrScore(9))).ColorScaleCriteria(Convert.ToInt32(_StrScore(10)))
                                        Case "sparkline_groups"
                                            ' Sparkline keys read the range's sparkline groups,
                                            ' with the group number taken from element 9 of
                                            ' _StrScore.
                                            _returnObject = tmpObject.SparklineGroups
                                        Case "sparkline_group"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9)))
                                        Case "sparkline_group_color"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).SeriesColor
                                        Case "sparkline_group_last"
                                            ' The point keys reach the group's Points settings:
                                            ' the last, highest, first and negative points, and
                                            ' the markers.
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).Points.Lastpoint
                                        Case "sparkline_group_high"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).Points.Highpoint
                                        Case "sparkline_group_marker"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).Points.Markers
                                        Case "sparkline_group_negative"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).Points.Negative
                                        Case "sparkline_group_firstpoint"
                                            _returnObject = tmpObject.SparklineGroups(Convert.ToInt32(_StrScore(9))).Points.Firstpoint
                                        Case "style"
                                            _returnObject = tmpObject.Style
                                    End Select
                                Case "pivottable"
                                    Dim objPivot
                                    ' The pivot table is chosen by its number on the sheet, read
                                    ' from cellAddress. This happens before the member switch, so
                                    ' a bad number fails even for member names that would return
                                    ' nothing.
                                    objPivot = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).pivottables(Convert.ToInt32(cellAddress))

                                    Select Case arrCol(1)
                                        ' Pivot members take their name or number from the end of
                                        ' _StrScore rather than from a fixed slot, so the array's
                                        ' length decides which entries are read.
                                        Case "pivot_field_name"
                                            _returnObject = objPivot.PivotFields(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "column_fields"
                                            _returnObject = objPivot.ColumnFields
                                        Case "row_fields"
                                            _returnObject = objPivot.RowFields
                                        Case "page_fields"
                                            _returnObject = objPivot.PageFields
                                        Case "column_field"
                                            _returnObject = objPivot.ColumnFields(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "cub_field_name"
                                            _returnObject = objPivot.CubeFields(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "row_field"
                                            _returnObject = objPivot.RowFields(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "row_field_data"
                                            ' The "_data" keys take two trailing entries: the
                                            ' field name second from last and the 1-based item
                                            ' position last. For example, an array ending in
                                            ' "Region", "3" gives the third cell of the Region row
                                            ' field's DataRange.
                                            _returnObject = objPivot.RowFields(Convert.ToString(_StrScore(_StrScore.Length - 2))).DataRange.item(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "page_field"
                                            _returnObject = objPivot.PageFields(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "page_field_visible"
                                            _returnObject = objPivot.PageFields(Convert.ToString(_StrScore(_StrScore.Length - 2))).VisibleItems(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "data_field"
                                            _returnObject = objPivot.DataFields(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "data_field1"
                                            _returnObject = objPivot.DataFields(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "data_field_data"
                                            _returnObject = objPivot.DataFields(Convert.ToString(_StrScore(_StrScore.Length - 2))).DataRange.item(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "page_field_range"
                                            ' "page_field_range" converts the last entry to a
                                            ' number, while "page_field" keeps it as a name, so
                                            ' the same array slot means different things depending
                                            ' on the key.
                                            _returnObject = objPivot.PageFields(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).DataRange
                                        Case "border_right"
                                            _returnObject = objPivot.borders(10)
                                        Case "tabstyle"
                                            _returnObject = objPivot.TableStyle2
                                        Case "format_condition"
                                            _returnObject = objPivot.FormatConditions(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                        Case "format_condition_fill"
                                            _returnObject = objPivot.FormatConditions(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).Interior
                                        Case Else
                                            ' An unrecognized member name returns the pivot table
                                            ' itself instead of Nothing.
                                            _returnObject = objPivot
                                    End Select

                                Case "chart_text_shape"
                                    Dim xlsChartObj As Object, xlsShape_n As Integer, tmpShapeObj
                                    ' The chart is picked by its number in cellAdd. Its shapes are
                                    ' then scanned in order for the first one whose text equals
                                    ' element 9 of _StrScore exactly.
                                    xlsChartObj = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd))
                                    For xlsShape_n = 1 To xlsChartObj.chart.shapes.count
                                        If xlsChartObj.chart.shapes(xlsShape_n).TextFrame2.TextRange.Text = Convert.ToString(_StrScore(9)) Then
                                            tmpShapeObj = xlsChartObj.chart.shapes(xlsShape_n)
                                            Exit For
                                        End If
                                    Next
                                    ' If no shape text matched, tmpShapeObj is still Nothing. In
                                    ' that case "x" returns Nothing, while "range" fails on the
                                    ' member access and reaches the Catch, which also gives
                                    ' Nothing.
                                    Select Case arrCol(1)
                                        Case "range"
                                            _returnObject = tmpShapeObj.TextFrame2.TextRange
                                        Case "x"
                                            _returnObject = tmpShapeObj
                                    End Select
                                Case "chart_object"
                                    ' Each "chart_object,..." member starts from the embedded
                                    ' chart numbered by cellAdd. Series are mostly looked up by
                                    ' name, taken from the last entry of _StrScore.
                                    Dim xlsChartObj = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).ChartObjects.Item(Convert.ToInt32(cellAdd))
                                    Select Case arrCol(1)
                                        Case "chart_c"
                                            _returnObject = xlsChartObj.Chart
                                        Case "legend"
                                            _returnObject = xlsChartObj.Chart.Legend
                                        Case "series"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "serieses"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection
                                        ' The shadow, fill and line keys all select the series by
                                        ' the same last entry, then step into its format objects.
                                        Case "serieses_shadow"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).shadow
                                        Case "series_fill"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.fill
                                        Case "series_line"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.line
                                        Case "series_line_forecolor"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.line.forecolor
                                        Case "series_fill_gradientstops"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.fill.GradientStops
                                        Case "series_fill_gradientstop"
                                            ' For a single gradient stop, the series name is
                                            ' second from last and the stop key is last in
                                            ' _StrScore.
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 2))).format.fill.GradientStops(Convert.ToString(_StrScore(_StrScore.Length - 1)))
                                        Case "series_fill_gradientstop_color"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 2))).format.fill.GradientStops(Convert.ToString(_StrScore(_StrScore.Length - 1))).Color
                                        Case "series_fill_background"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.fill.backcolor
                                        Case "series_fill_foreground"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).format.fill.forecolor
                                        Case "series_data_point"
                                            ' Here the order is reversed: the last entry names the
                                            ' series and the entry before it is the point number.
                                            ' An array ending in "4", "Sales" therefore reaches
                                            ' point 4 of series "Sales".
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).points(Convert.ToInt32(_StrScore(_StrScore.Length - 2)))
                                        Case "series_labels"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).datalabels
                                        Case "series_labels_font"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 1))).datalabels.Format.textframe2.textrange.font
                                        Case "series_fore"
                                            ' "series_fore" names its series through cellAddress
                                            ' instead of _StrScore.
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(cellAddress)).Format.Line.ForeColor
                                        Case "title"
                                            _returnObject = xlsChartObj.Chart.ChartTitle
                                        Case "axes_x"
                                            _returnObject = xlsChartObj.Chart.Axes(1)
                                        Case "axes_x_title"
                                            _returnObject = xlsChartObj.Chart.Axes(1).AxisTitle
                                        Case "axes_x_ticklabels"
                                            _returnObject = xlsChartObj.Chart.Axes(1).TickLabels
                                        Case "axes_y"
                                            _returnObject = xlsChartObj.Chart.Axes(2)
                                        Case "axes_y_title"
                                            _returnObject = xlsChartObj.Chart.Axes(2).AxisTitle
                                        Case "axes_x_tick_font"
                                            _returnObject = xlsChartObj.Chart.Axes(1).TickLabels.font
                                        Case "axes_y_tick_font"
                                            _returnObject = xlsChartObj.Chart.Axes(2).TickLabels.font
                                        Case "title_font"
                                            ' The last entry of _StrScore is the start character,
                                            ' and the font covers the title from there to its end.
                                            _returnObject = xlsChartObj.Chart.ChartTitle.Characters(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).font
                                        Case "title_fill"
                                            _returnObject = xlsChartObj.Chart.ChartTitle.Format.Fill
                                        Case "top_left"
                                            _returnObject = xlsChartObj.TopLeftCell
                                        Case "bottom_right"
                                            _returnObject = xlsChartObj.BottomRightCell
                                        Case "labels"
                                            ' "labels" and "label" read the series name and label
                                            ' number from the fixed elements 9 and 10.
                                            ' "label_font", by contrast, reads them from the last
                                            ' two entries.
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(9))).DataLabels
                                        Case "label"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(9))).DataLabels(Convert.ToInt32(_StrScore(10)))
                                        Case "label_font"
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToString(_StrScore(_StrScore.Length - 2))).DataLabels(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).font
                                        Case "three_d"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.ThreeD
                                        Case "series_three_d"
                                            ' "series_three_d" converts element 9 to a number, so
                                            ' it picks the series by position, while the
                                            ' neighboring series keys pick by name.
                                            _returnObject = xlsChartObj.Chart.SeriesCollection(Convert.ToInt32(_StrScore(9))).Format.ThreeD
                                        Case "plot_fill"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.Fill
                                        Case "plot_line"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.line
                                        Case "plot_line_forecolor"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.line.forecolor
                                        Case "plot_fill_back"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.Fill.BackColor
                                        Case "plot_fill_fore"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.Fill.ForeColor
                                        Case "chart_fill"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Fill
                                        Case "chart_area_back"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Fill.BackColor
                                        Case "chart_area_fore"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Fill.ForeColor
                                        Case "chart_line"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Line
                                        Case "chart_line_fore"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Line.Forecolor
                                        Case "chart_glow"
                                            _returnObject = xlsChartObj.Chart.ChartArea.Format.Glow
                                        Case "chart_plot_line"
                                            _returnObject = xlsChartObj.Chart.PlotArea.Format.Line
                                        Case "chart_group"
                                            ' Chart groups are numbered from 1, and the number
                                            ' comes from the last entry of _StrScore.
                                            _returnObject = xlsChartObj.Chart.ChartGroups(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                                    End Select
                                Case "worksheet_shape"
                                    ' The sheet is activated first, then the shape is picked by
                                    ' its position in Shapes, taken from cellAdd.
                                    _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).activate
                                    Dim xlsShapes = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Shapes.Item(Convert.ToInt32(cellAdd))
                                    Select Case arrCol(1)
                                        Case "group_range"
                                            ' The "group_" members pick a member of a grouped
                                            ' shape by its position, taken from element 9. On a
                                            ' shape that is not a group, GroupItems raises an
                                            ' error, which ends in the Catch.
                                            _returnObject = xlsShapes.GroupItems(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange
                                        Case "group_line"
                                            _returnObject = xlsShapes.GroupItems(Convert.ToInt32(_StrScore(9))).line
                                        Case "group_range_font"
                                            _returnObject = xlsShapes.GroupItems(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange.font
                                        Case "group_fill"
                                            _returnObject = xlsShapes.GroupItems(Convert.ToInt32(_StrScore(9))).Fill
                                        Case "group_fill_forecolor"
                                            _returnObject = xlsShapes.GroupItems(Convert.ToInt32(_StrScore(9))).Fill.forecolor
                                        Case "top_left"
                                            _returnObject = xlsShapes.TopLeftCell
                                        Case "bottom_right"
                                            _returnObject = xlsShapes.BottomRightCell
                                        Case "smartart_layout"
                                            ' SmartArt keys need a SmartArt shape. The node keys
                                            ' take the node number from element 9, counted over
                                            ' AllNodes, which also includes nested nodes.
                                            _returnObject = xlsShapes.SmartArt.Layout
                                        Case "smartart_style"
                                            _returnObject = xlsShapes.SmartArt.QuickStyle
                                        Case "smartart_color"
                                            _returnObject = xlsShapes.SmartArt.Color
                                        Case "smartart_node_text"
                                            _returnObject = xlsShapes.SmartArt.AllNodes.Item(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange
                                        Case "smartart_node_text_fill_forecolor"
                                            _returnObject = xlsShapes.SmartArt.AllNodes.Item(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange.font.Fill.ForeColor
                                        Case "smartart_text_font"
                                            _returnObject = xlsShapes.SmartArt.AllNodes.Item(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange.Font
                                        Case "smartart_text_reflection"
                                            _returnObject = xlsShapes.SmartArt.AllNodes.Item(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange.Font.Reflection
                                        Case "smartart_text_shadow"
                                            _returnObject = xlsShapes.SmartArt.AllNodes.Item(Convert.ToInt32(_StrScore(9))).TextFrame2.TextRange.Font.Shadow
                                        Case "fill_back_color"
                                            _returnObject = xlsShapes.Fill.BackColor
                                        Case "fill_back_gradientstops"
                                            _returnObject = xlsShapes.Fill.GradientStops
                                        Case "fill_back_gradientstop"
                                            ' Gradient stop keys take the stop number from element
                                            ' 9 and count from 1.
                                            _returnObject = xlsShapes.Fill.GradientStops.Item(Convert.ToInt32(_StrScore(9)))
                                        Case "fill_back_gradientstop_color"
                                            _returnObject = xlsShapes.Fill.GradientStops.Item(Convert.ToInt32(_StrScore(9))).Color
                                        ' "x" returns the shape itself, for callers that need more
                                        ' than the listed members.
                                        Case "x"
                                            _returnObject = xlsShapes
                                    End Select
                                Case "group_shape"
                                    ' This key carries a number itself: "group_shape,3" passes 3
                                    ' to getGroupShapeObj along with the workbook name and
                                    ' cellAddress. CInt on text that is not a number throws into
                                    ' the Catch.
                                    _returnObject = getGroupShapeObj(xlsFile, CInt(arrCol(1)), cellAddress)
                                Case "slicercache"
                                    ' The slicer cache is chosen by the number in cellAddress. Its
                                    ' items and slicers are then picked by element 9 of _StrScore,
                                    ' and an unknown member returns the cache itself.
                                    Dim objSlicerCache = _ex.Workbooks.Item(xlsFile).SlicerCaches(Convert.ToInt32(cellAddress))
                                    Select Case arrCol(1)
                                        Case "sliceritems"
                                            _returnObject = objSlicerCache.SlicerItems
                                        Case "sliceritem"
                                            _returnObject = objSlicerCache.SlicerItems(Convert.ToInt32(_StrScore(9)))
                                        Case "slicers"
                                            _returnObject = objSlicerCache.Slicers(Convert.ToInt32(_StrScore(9)))
                                        Case "slicers_style"
                                            _returnObject = objSlicerCache.Slicers(Convert.ToInt32(_StrScore(9))).Style
                                        Case "bottom_right"
                                            _returnObject = objSlicerCache.Slicers(Convert.ToInt32(_StrScore(9))).Shape.BottomRightCell
                                        Case Else
                                            _returnObject = objSlicerCache
                                    End Select
                                Case "alternative_shape"
                                    ' The shape comes from getShapeObj, given the workbook name
                                    ' and cellAddress. "hyperlink", "top_left" and "bottom_right"
                                    ' read from that shape, and any other member returns it whole.
                                    Dim objShape = getShapeObj(xlsFile, cellAddress)
                                    Select Case arrCol(1)
                                        Case "hyperlink"
                                            _returnObject = objShape.hyperlink
                                        Case "top_left"
                                            _returnObject = objShape.TopLeftCell
                                        Case "bottom_right"
                                            _returnObject = objShape.BottomRightCell
                                        Case Else
                                            _returnObject = objShape
                                    End Select
                                Case "worksheet"
                                    ' Worksheet members use cellAdd as a 1-based number, whether
                                    ' it picks a column, a row, a page break or an allowed edit
                                    ' range.
                                    Dim objWorksheet = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName)
                                    Select Case arrCol(1)
                                        Case "column"
                                            _returnObject = objWorksheet.columns(Convert.ToInt32(cellAdd))
                                        Case "row"
                                            _returnObject = objWorksheet.rows(Convert.ToInt32(cellAdd))
                                        Case "hpagebreak"
                                            _returnObject = objWorksheet.HPageBreaks(Convert.ToInt32(cellAdd))
                                        Case "hpagebreak_location"
                                            _returnObject = objWorksheet.HPageBreaks(Convert.ToInt32(cellAdd)).location
                                        Case "vpagebreak_location"
                                            _returnObject = objWorksheet.VPageBreaks(Convert.ToInt32(cellAdd)).location
                                        Case "vpagebreak"
                                            _returnObject = objWorksheet.VPageBreaks(Convert.ToInt32(cellAdd))
                                        Case "protection_allow_range"
                                            ' AllowEditRanges lists the ranges users may edit
                                            ' while the sheet is protected; the "_range" key
                                            ' returns the cells of the numbered entry.
                                            _returnObject = objWorksheet.Protection.AllowEditRanges(Convert.ToInt32(cellAdd)).Range
                                        Case "protection_allow"
                                            _returnObject = objWorksheet.Protection.AllowEditRanges(Convert.ToInt32(cellAdd))
                                    End Select
                                Case "pagesetup"
                                    ' Page setup members read the sheet's header settings, and
                                    ' "page_rightheader" picks a page from the Pages collection by
                                    ' the number in cellAdd.
                                    Dim objPageSetup = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).PageSetup
                                    Select Case arrCol(1)
                                        Case "left_header_picture"
                                            _returnObject = objPageSetup.LeftHeaderPicture
                                        Case "evenpage_header"
                                            _returnObject = objPageSetup.EvenPage.LeftHeader
                                        Case "evenpage_centerheader"
                                            _returnObject = objPageSetup.EvenPage.CenterHeader
                                        Case "page_rightheader"
                                            _returnObject = objPageSetup.Pages.Item(Convert.ToInt32(cellAdd)).RightHeader
                                        Case "pages"
                                            _returnObject = objPageSetup.Pages
                                    End Select
                                Case "work_table"
                                    ' "work_table" picks the table by number, and
                                    ' "work_table_name" below picks it by the name in cellAdd.
                                    ' Both offer the same members. DataBodyRange excludes the
                                    ' header row and is Nothing for a table without data rows.
                                    Dim objWorkTable = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects(Convert.ToInt32(cellAdd))
                                    Select Case arrCol(1)
                                        Case "databody_range"
                                            _returnObject = objWorkTable.DataBodyRange
                                        Case "table_style"
                                            _returnObject = objWorkTable.TableStyle
                                        Case "list_columns"
                                            _returnObject = objWorkTable.ListColumns
                                        Case "range"
                                            _returnObject = objWorkTable.Range
                                        Case "header_rowrange"
                                            _returnObject = objWorkTable.HeaderRowRange
                                    End Select
                                Case "work_table_name"
                                    Dim objWorkTable = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).listobjects(Convert.ToString(cellAdd))
                                    Select Case arrCol(1)
                                        Case "databody_range"
                                            _returnObject = objWorkTable.DataBodyRange
                                        Case "table_style"
                                            _returnObject = objWorkTable.TableStyle
                                        Case "list_columns"
                                            _returnObject = objWorkTable.ListColumns
                                        Case "range"
                                            _returnObject = objWorkTable.Range
                                        Case "header_rowrange"
                                            _returnObject = objWorkTable.HeaderRowRange
                                    End Select
                                Case "model_relationship"
                                    ' The relationship is looked up in the workbook's data model,
                                    ' with cellAdd passed as a string.
                                    Dim objModelRel = _ex.Workbooks.Item(xlsFile).Model.ModelRelationships(Convert.ToString(cellAdd))
                                    Select Case arrCol(1)
                                        Case "primary_key_table"
                                            _returnObject = objModelRel.PrimaryKeyTable
                                        Case "primary_key_column"
                                            _returnObject = objModelRel.PrimaryKeyColumn
                                        Case "foreign_key_table"
                                            _returnObject = objModelRel.ForeignKeyTable
                                        Case "foreign_key_column"
                                            _returnObject = objModelRel.ForeignKeyColumn
                                    End Select
                                Case "workbook"
                                    Dim objWorkbook = _ex.Workbooks.Item(xlsFile)
                                    Select Case arrCol(1)
                                        Case "style_font"
                                            ' Workbook styles are looked up by the style name held
                                            ' in cellAddress.
                                            _returnObject = objWorkbook.styles(cellAddress).Font
                                    End Select
                                Case "auto_filter"
                                    _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Activate()
                                    _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).Range("A1").Activate()
                                    Dim objAutoFilter = _ex.Workbooks.Item(xlsFile).Sheets.Item(sheetName).AutoFilter
                                    Select Case arrCol(1)
                                        Case "filter"
                                            ' The filter number comes from cellAddress. Filters
                                            ' are counted by column within the filtered range,
                                            ' starting from 1.
                                            _returnObject = objAutoFilter.Filters(Convert.ToInt32(cellAddress))
                                    End Select
                            End Select
                        End If
                End Select
            ElseIf sheetType = 2 Then
                ' Chart sheets are reached by name through Charts.Item(sheetName). Here
                ' cellAddress, not cellAdd, carries the series number or name, so the cell
                ' argument is not used.
                Select Case objectStr
                    Case "chart"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName)
                    Case "chart_area"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).ChartArea
                    Case "series"
                        ' "series" passes a number and "series_name" passes a string, so the first
                        ' picks a series by position and the second by name.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToInt32(cellAddress))
                    Case "series_name"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress))
                    Case "serieses"
                        ' The whole SeriesCollection is returned for callers that count or iterate
                        ' series.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection
                    Case "title"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).ChartTitle
                    Case "title_font"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).ChartTitle.font
                    Case "axes_x"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).axes(1)
                    Case "axes_y"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).axes(2)
                    Case "legend"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).Legend
                    Case "legend_font"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).Legend.font
                    Case "series_datalabels"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress)).DataLabels
                    Case "series_data_point"
                        ' Data point keys name the series through cellAddress and take the point
                        ' number from the last entry of _StrScore.
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress)).points(Convert.ToInt32(_StrScore(_StrScore.Length - 1)))
                    Case "series_data_point_fill"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress)).points(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).Fill
                    Case "series_data_point_border"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress)).points(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).Border
                    Case "series_data_point_fill_forecolor"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).SeriesCollection(Convert.ToString(cellAddress)).points(Convert.ToInt32(_StrScore(_StrScore.Length - 1))).Fill.ForeColor
                    Case "chart_group"
                        _returnObject = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).ChartGroups(Convert.ToString(cellAddress))
                    Case Else
                        ' For chart sheets, the prefix is tested in a chain of separate If blocks.
                        ' Each block compares arrCol(0) with a different literal, so at most one
                        ' of them sets the result.
                        If objectStr.IndexOf(",") > -1 Then
                            Dim arrCol() As String
                            arrCol = objectStr.Split(",")
                            If arrCol(0) = "axes_x" Then
                                ' Inside each With block, the dotted members act on the object
                                ' named in the With line, which here is the category axis.
                                With _ex.Workbooks(xlsFile).Charts(sheetName).Axes(1)
                                    Select Case arrCol(1)
                                        Case "title"
                                            _returnObject = .axistitle
                                        Case "ticklabel"
                                            _returnObject = .ticklabels
                                        Case "ticklabel_font"
                                            _returnObject = .ticklabels.font
                                        Case "border"
                                            _returnObject = .border
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "axes_y" Then
                                With _ex.Workbooks(xlsFile).Charts(sheetName).Axes(2)
                                    Select Case arrCol(1)
                                        Case "title"
                                            _returnObject = .axistitle
                                        Case "ticklabel"
                                            _returnObject = .ticklabels
                                        Case "ticklabel_font"
                                            _returnObject = .ticklabels.font
                                        Case "format_line"
                                            _returnObject = .format.Line
                                        Case "format_line_fore"
                                            _returnObject = .format.Line.forecolor
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "axes_y_1" Then
                                ' Axes(2, 2) asks for the value axis in the secondary axis group.
                                ' It exists only when some series is plotted on the secondary
                                ' axis; otherwise the call fails into the Catch.
                                With _ex.Workbooks(xlsFile).Charts(sheetName).Axes(2, 2)
                                    Select Case arrCol(1)
                                        Case "title"
                                            _returnObject = .axistitle
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "plotarea" Then
                                With _ex.Workbooks(xlsFile).Charts(sheetName).plotarea
                                    Select Case arrCol(1)
                                        Case "format_line"
                                            _returnObject = .format.Line
                                        Case "format_line_fore"
                                            _returnObject = .format.Line.forecolor
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "chart_area" Then
                                With _ex.Workbooks(xlsFile).Charts(sheetName).chartarea
                                    Select Case arrCol(1)
                                        Case "font"
                                            _returnObject = .format.textframe2.textrange.font
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "series" Then
                                ' The series is named by cellAddress. "border" and "line" return
                                ' the same Line format, and "inline" returns its fill.
                                With _ex.Workbooks(xlsFile).Charts(sheetName).seriescollection(Convert.ToString(cellAddress))
                                    Select Case arrCol(1)
                                        Case "data_label"
                                            _returnObject = .DataLabels
                                        Case "inline"
                                            _returnObject = .format.fill
                                        Case "line"
                                            _returnObject = .format.line
                                        Case "shadow"
                                            _returnObject = .format.shadow
                                        Case "inline_fore"
                                            _returnObject = .format.fill.ForeColor
                                        Case "border"
                                            _returnObject = .format.Line
                                        Case "borderforecolor"
                                            _returnObject = .format.Line.ForeColor
                                    End Select
                                End With
                            End If
                            If arrCol(0) = "point_data_label" Then
                                Dim lineSplit() As String
                                lineSplit = cellAddress.Split(",")
                                ' The point number is embedded in the key, and cellAddress must be
                                ' a plain number here. For example, "point_data_label,4" with
                                ' cellAddress "2" gives the data label of point 4 in series 2.
                                _returnObject = _ex.Workbooks(xlsFile).Charts(sheetName).seriescollection(Convert.ToInt32(cellAddress)).Points(Convert.ToInt32(arrCol(1))).DataLabel
                            End If
                            If arrCol(0) = "title" Then
                                ' Title members: "font" covers all title characters, "inline"
                                ' returns the fill and "shadow" returns the shadow.
                                Dim tmpObj = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).charttitle
                                Select Case arrCol(1)
                                    Case "font"
                                        _returnObject = tmpObj.Characters.font
                                    Case "inline"
                                        _returnObject = tmpObj.format.fill
                                    Case "shadow"
                                        _returnObject = tmpObj.format.shadow
                                End Select
                            End If
                            If arrCol(0) = "chart_group" Then
                                ' The chart group is looked up by cellAddress passed as a string,
                                ' and only the radar axis label font is offered.
                                Dim tmpObj = _ex.Workbooks.Item(xlsFile).Charts.Item(sheetName).chartgroups(Convert.ToString(cellAddress))
                                Select Case arrCol(1)
                                    Case "radar_axis_label_font"
                                        _returnObject = tmpObj.RadarAxisLabels.font
                                End Select
                            End If
                        End If
                End Select
            End If

            ' This is the single exit point for all branches except the early return in "name1".
            ' An unmatched key or member leaves Nothing here.
            getObject = _returnObject
        Catch ex As Exception
            ' Failures are written to _Log, prefixed with the num field, followed by the exception
            ' message, and Nothing is returned. Callers therefore cannot tell a failed lookup from
            ' a key that this method does not handle.
            _Log.WriteLine(num & " Error =>" & ex.Message)
            getObject = Nothing
        End Try
    End Function
   
End Class
