Imports System.Reflection

' getObject is 004's CSFEXCEL2016.getObject, run on ExcelScore's state: both classes keep it in fields of the
' same names (_ex, _currentFile, sheetType, sheetName, objectStr, cellAddress, _StrScore, oRange, ...), which are
' handed to it before the call and back after it. The answer workbook is the decoded copy (".xxxx"), and 019's
' keys call a cell 儲存格 (execScore walks the cells of a range for it), where 004 says cell.
Partial Public Class ExcelScore
    Private _excel2016 As BrameTo.CSFEXCEL2016

    Function getObject(ByVal sType As Integer, Optional ByVal cell As Integer = 0) As Object
        Const all As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        If _excel2016 Is Nothing Then _excel2016 = New BrameTo.CSFEXCEL2016
        Dim fields As New List(Of FieldInfo())
        For Each f As FieldInfo In GetType(ExcelScore).GetFields(all)
            Dim target As FieldInfo = GetType(BrameTo.CSFEXCEL2016).GetField(f.Name, all)
            If target IsNot Nothing AndAlso target.FieldType Is f.FieldType Then
                fields.Add({f, target})
                target.SetValue(_excel2016, f.GetValue(Me))
            End If
        Next
        GetType(BrameTo.CSFEXCEL2016).GetField("_tag_file", all).SetValue(_excel2016, ".xxxx")
        GetType(BrameTo.CSFEXCEL2016).GetField("objectStr", all).SetValue(_excel2016, objectStr.Replace("儲存格", "cell"))
        Try
            Return _excel2016.getObject(sType, cell)
        Finally
            For Each pair As FieldInfo() In fields
                If pair(0).Name <> "objectStr" Then pair(0).SetValue(Me, pair(1).GetValue(_excel2016))
            Next
        End Try
    End Function
End Class
