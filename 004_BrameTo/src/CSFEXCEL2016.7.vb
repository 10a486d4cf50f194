Imports System.IO

Partial Public Class CSFEXCEL2016


    ''' <summary>
    ''' Maps a Chinese setting label to the Excel object-model property name used when checking
    ''' answers. The mapping is many-to-one: for example, 捲動首列 and 最上列號 both give ScrollRow, so the
    ''' result cannot be turned back into a single label.
    ''' </summary>
    Public Function getPropertyName(ByVal src As String) As String
        Dim s As String = ""
        ' Matching is on the exact whole string, with no trimming, so a label with a stray space
        ' falls through to Case Else. Select Case stops at the first Case that matches, so when a
        ' label appears more than once, only its earliest entry takes effect.
        Select Case src
            Case "對齊方式" : s = "Alignment"
            Case "水平對齊" : s = "HorizontalAlignment"
            Case "垂直對齊" : s = "VerticalAlignment"
            Case "高度" : s = "Height"
            Case "寬度" : s = "Width"
            Case "公式" : s = "Formula"
            Case "斜體" : s = "Italic"
            Case "格式" : s = "NumberFormat"
            Case "資料" : s = "Value"
            Case "合併儲存格" : s = "count"
            Case "列高" : s = "RowHeight"
            Case "欄寬" : s = "ColumnWidth"
            Case "交替文字" : s = "AlternativeText"
            Case "公式" : s = "Formula"
            Case "參照" : s = "RefersTo"
            Case "名稱" : s = "Name"
            Case "大小" : s = "Size"
            Case "凍結" : s = "FreezePanes"
            Case "最上列號" : s = "ScrollRow"
            Case "隱藏欄位標題" : s = "DisplayFieldCaptions"
            Case "篩選模式" : s = "FilterMode"
            Case "位址" : s = "Address"
            Case "子位址" : s = "SubAddress"
            Case "隱藏" : s = "Hidden"
            Case "型態" : s = "Type"
            Case "快取型態" : s = "AutoShapeType"
            Case "依資料點分色" : s = "VaryByCategories"
            Case "列號" : s = "Row"
            Case "欄號" : s = "Column"
            Case "文字" : s = "Text"
            Case "粗體" : s = "Bold"
            Case "底線" : s = "Underline"
            Case "方向" : s = "Orientation"
            Case "主要刻度間距" : s = "MajorUnit"
            Case "線條樣式" : s = "LineStyle"
            Case "圓角" : s = "RoundedCorners"
            Case "陰影" : s = "Shadow"
            Case "隱藏" : s = "Hidden"
            ' A trailing digit makes the label a separate key. 公式1 gives Formula1 while 公式 gives
            ' Formula, and 方向1 gives Direction while 方向 gives Orientation.
            Case "公式1" : s = "Formula1"
            Case "顏色索引" : s = "ColorIndex"
            Case "位置" : s = "Position"
            Case "表格樣式" : s = "TableStyle"
            Case "標題列" : s = "PrintTitleRows"
            Case "標題欄" : s = "PrintTitleColumns"
            Case "首頁不同" : s = "DifferentFirstPageHeaderFooter"
            Case "文件縮放" : s = "ScaleWithDocHeaderFooter"
            Case "對齊邊界" : s = "AlignMarginsHeaderFooter"
            Case "右頁首" : s = "RightHeader"
            Case "中頁首" : s = "CenterHeader"
            Case "中頁尾" : s = "CenterFooter"
            Case "右頁尾" : s = "RightFooter"
            Case "前景顏色" : s = "ForeColor"
            Case "圖表類型" : s = "ChartType"
            Case "有標記" : s = "HasDataLabels"
            Case "透視效果" : s = "Perspective"
            Case "數量" : s = "Count"
            Case "首欄" : s = "ShowTableStyleFirstColumn"
            Case "高百分比" : s = "PercentMax"
            Case "低百分比" : s = "PercentMin"
            Case "顏色" : s = "Color"
            Case "背景顏色" : s = "BackColor"
            Case "運算子" : s = "Operator"
            Case "樣式" : s = "Style"
            Case "調整頁寬" : s = "FitToPagesWide"
            Case "調整頁高" : s = "FitToPagesTall"
            Case "內部高度" : s = "InsideHeight"
            Case "顯示主格" : s = "HasMajorGridlines"
            Case "顯示次格" : s = "HasMinorGridlines"
            Case "最小值" : s = "MinimumScale"
            Case "最大值" : s = "MaximumScale"
            Case "主刻類型" : s = "MajorTickMark"
            Case "粗細" : s = "Weight"
            Case "篩選模式" : s = "FilterMode"
            Case "開啟" : s = "On"
            Case "條件1" : s = "Criteria1"
            Case "條件2" : s = "Criteria2"
            Case "檔名" : s = "Filename"
            Case "上邊界" : s = "TopMargin"
            Case "下邊界" : s = "BottomMargin"
            Case "左界" : s = "LeftMargin"
            Case "右界" : s = "RightMargin"
            Case "中央水平" : s = "CenterHorizontally"
            Case "中央垂直" : s = "CenterVertically"
            Case "列印格線" : s = "PrintGridlines"
            Case "縮放比例" : s = "Zoom"
            Case "點樣式" : s = "DashStyle"
            Case "捲動首列" : s = "ScrollRow"
            Case "捲動首欄" : s = "ScrollColumn"
            Case "縮排" : s = "IndentLevel"
            Case "對應座標" : s = "AxisGroup"
            Case "位移Y" : s = "OffsetY"
            Case "自動換列" : s = "WrapText"
            Case "首格" : s = "Location"
            Case "索引" : s = "Index"
            Case "圖表樣式" : s = "ChartStyle"
            Case "標記前景索引" : s = "MarkerForegroundColorIndex"
            Case "漸層樣式" : s = "GradientStyle"
            Case "漸層型態" : s = "GradientType"
            Case "漸層顏色" : s = "GradientColorType"
            Case "註解文字" : s = "NoteText"
            Case "保護模式" : s = "ProtectionMode"
            Case "替代文字" : s = "AlternativeText"
            Case "第二繪製" : s = "SecondaryPlot"
            Case "有圖例" : s = "HasLegend"
            Case "顯示百分比" : s = "ShowPercentage"
            Case "顯示類別" : s = "ShowCategoryName"
            Case "圖表型態" : s = "ChartType"
            Case "縮字適欄" : s = "ShrinkToFit"
            Case "類別名稱" : s = "CategoryNames"
            Case "間距" : s = "GapWidth"
            Case "來源資料" : s = "SourceData"
            Case "上方" : s = "Top"
            Case "左方" : s = "Left"
            Case "光大" : s = "Radius"
            Case "有標題" : s = "HasTitle"
            Case "佈景顏色" : s = "PatternThemeColor"
            Case "保護內容" : s = "ProtectContents"
            Case "透視角度" : s = "FieldOfView"
            Case "帶狀欄" : s = "ShowTableStyleColumnStripes"
            Case "帶狀列" : s = "ShowTableStyleRowStripes"
            Case "凍結首列" : s = "SplitRow"
            Case "凍結首欄" : s = "SplitColumn"
            Case "配色" : s = "RGB"
            Case "可見" : s = "Visible"
            Case "字距" : s = "Spacing"
            Case "佈景加深" : s = "PatternTintAndShade"
            Case "加深" : s = "TintAndShade"
            Case "主題色彩" : s = "ThemeColor"
            Case "填滿型態" : s = "BarFillType"
            Case "列印區" : s = "PrintArea"
            Case "奇C" : s = "OddAndEvenPagesHeaderFooter"
            Case "方向1" : s = "Direction"
            Case "格連" : s = "NumberFormatLinked"
            Case "隱全" : s = "ShowAllFieldButtons"
            Case "標文" : s = "Caption"
            Case "版配" : s = "LayoutRowDefault"
            Case "編碼" : s = "ID"
            Case "首邊" : s = "HeaderMargin"
            Case "尾邊" : s = "FooterMargin"
            Case "標記大小" : s = "MarkerSize"
            Case "標記樣式" : s = "MarkerStyle"
            Case "標記背色" : s = "MarkerBackgroundColor"
            Case "循印" : s = "Order"
            Case "Z旋轉" : s = "RotationZ"
            Case "Y旋轉" : s = "RotationY"
            Case "X旋轉" : s = "RotationX"
            ' Any unknown label is returned as it was given. This means an English property name
            ' passed in comes back unchanged, and an empty string comes back empty.
            Case Else
                s = src
        End Select

        ' Every branch assigns s, so the initial empty value is never what gets returned. A
        ' Nothing input matches no Case, so it reaches Case Else and Nothing is returned.
        Return s
    End Function

    ''' <summary>The first shape of the sheet whose alternative text contains txt (any case); Nothing if none.</summary>
    Public Function getShapeObj(fileName As String, txt As String)
        Dim _b As Object = Nothing
        For _a As Integer = 1 To _ex.Workbooks(fileName).Sheets(sheetName).Shapes.Count
            If _ex.Workbooks(fileName).Sheets(sheetName).Shapes(_a).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                _b = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(_a)
                Exit For
            End If
        Next
        Return _b
    End Function

    ''' <summary>The first shape of group shape s_index (1-based) whose alternative text contains txt; Nothing if none.</summary>
    Public Function getGroupShapeObj(fileName As String, s_index As Integer, txt As String)
        Dim _b As Object = Nothing
        For _a As Integer = 1 To _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems.Count
            If _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(_a).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                _b = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(_a)
                Exit For
            End If
        Next
        Return _b
    End Function

    ''' <summary>Lets the progress window repaint while long shape scans run.</summary>
    Sub chgProgressText()
        Application.DoEvents()
    End Sub

    ''' <summary>Closes the workbooks and Excel, then deletes the decoded answer copies and the candidate copies.</summary>
    Public Sub Close()
        closeWorkbook()
        _ex.Quit()
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_ex)
        _ex = Nothing
        Try
            For Each f As String In _dXlsxFile.Split(",")
                File.Delete(_dXlsxPath & "\" & f)
            Next
            For i As Integer = 0 To sFilecopy.Length - 1
                File.Delete(_sXlsxPath & "\" & sFilecopy(i))
            Next
        Catch ex As Exception
        End Try
    End Sub
End Class
