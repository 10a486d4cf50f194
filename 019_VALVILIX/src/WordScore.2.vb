Imports Microsoft.Office.Interop

Partial Public Class WordScore
    ''' <summary>
    ''' The row's object in the decoded answer copy (n = 1, "WPA01.docx" opened as "WPA01.xxxx") or in
    ''' the candidate's document (n = 2). objType names it from the document: "document" is the
    ''' document itself, else a member path such as "PageSetup" or "Paragraphs.Range.Font", whose first
    ''' member is indexed by objData when it is given (a number, or a name such as a shape's). Nothing
    ''' when it is not there.
    ''' </summary>
    Public Function getObject(ByVal n As Integer) As Object
        Try
            Dim o As Object = _wd.Documents.Item(If(n = 1, _currentFile.Replace("docx", "xxxx"), _currentFile))
            Dim members() As String = objType.Split("."c)
            If members(0) <> "document" Then o = CallByName(o, members(0), CallType.Get)
            If objData <> "" Then o = CallByName(o, "Item", CallType.Get, If(IsNumeric(objData), CInt(objData), objData))
            For i As Integer = 1 To members.Length - 1
                o = CallByName(o, members(i), CallType.Get)
            Next
            Return o
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>The candidate's document has the row's object.</summary>
    Public Function Compare5(ByVal o2 As Object) As Boolean
        Compare5 = o2 IsNot Nothing
        _Log.WriteLine(If(Compare5, "", "error") & num & objType & "(" & objData & ")")
    End Function

    ''' <summary>The candidate's object has the value that field 8 of the row gives its property.</summary>
    Public Function Compare6(ByVal o2 As Object) As Boolean
        Try
            Dim obj2 As String = CallByName(o2, propertyName, CallType.Get).ToString
            Compare6 = obj2.Trim = _StrScore(8).Trim
            _Log.WriteLine(If(Compare6, "", "error") & num & objType & "." & propertyName & "=" & _StrScore(8).Trim & " ; " & objType & "." & propertyName & "=" & obj2)
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare6 = False
        End Try
    End Function

    ''' <summary>Closes every open document, answer copies and the candidate's, without saving.</summary>
    Public Sub closeDocuments()
        For i As Integer = _wd.Documents.Count To 1 Step -1
            CType(_wd.Documents.Item(i), Word._Document).Close(False)
        Next
    End Sub
End Class
