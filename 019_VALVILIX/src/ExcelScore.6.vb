' Searches the sheet named by sheetName in an open workbook of _ex for a shape whose alternative
' text contains txt, ignoring case, either among the sheet's shapes or inside one grouped shape.
Imports Microsoft.Office.Interop
Imports adodb

Imports Microsoft.Office.Interop.Excel.XlChartType


Partial Public Class ExcelScore

    Public Function getShapeObj(fileName As String, txt As String)
        Dim _b As Object = Nothing
        For _a As Integer = 1 To _ex.Workbooks(fileName).Sheets(sheetName).Shapes.Count
            ' Excel collections start at 1, so the first matching shape wins, and Nothing is
            ' returned if none matches.
            If _ex.Workbooks(fileName).Sheets(sheetName).Shapes(_a).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                _b = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(_a)
                Exit For
            End If
        Next
        Return _b
    End Function

    Public Function getGroupShapeObj(fileName As String, s_index As Integer, txt As String)
        Dim _b As Object = Nothing


        ' s_index picks one of the sheet's shapes, and its GroupItems are searched in the same
        ' way.
        For _a As Integer = 1 To _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems.Count
            If _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(_a).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                _b = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(_a)
                Exit For
            End If
        Next

        Return _b

    End Function

    Public Sub jn()

    End Sub

End Class
