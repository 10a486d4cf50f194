Imports System.IO
Imports Microsoft.Office.Interop

Partial Public Class WordScore
    ''' <summary>
    ''' The row's object, as 004's CSFWORD2016.getObject finds it, in the decoded answer copy (n = 1,
    ''' "WPA01.docx" opened as "WPA01.xxxx", the first opened) or in the candidate's document (n = 2).
    ''' objType picks the object; objData is its index or name. Nothing when it is not there.
    ''' </summary>
    Public Function getObject(ByVal n As Integer) As Object
        Try
            Dim doc As Object = _wd.Documents.Item(If(n = 1, Path.GetFileNameWithoutExtension(_currentFile) & ".xxxx", _currentFile))
            Select Case objType
                Case "文件", "document"
                    Return doc
                Case "內容", "content"
                    Return doc.Content
                Case "版面設定", "pagesetup"
                    Return doc.PageSetup
                Case "節", "section"
                    Return doc.Sections(Convert.ToInt32(objData)).PageSetup
                Case "摘要資訊", "property"
                    Return doc.BuiltInDocumentProperties(objData)
                Case "段落", "paragraph"
                    Return doc.Paragraphs(Convert.ToInt32(objData))
                Case "段落文字", "paragraph_text"
                    Return doc.Paragraphs(Convert.ToInt32(objData)).Range
                Case "字型", "font"
                    Return doc.Paragraphs(Convert.ToInt32(objData)).Range.Font
                Case "表格", "table"
                    Return doc.Tables(Convert.ToInt32(objData))
                Case "圖案", "shape"
                    Return getHShape(doc, objData)
            End Select
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
        End Try
        Return Nothing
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
