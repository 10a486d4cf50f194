Partial Public Class CSFWORD2016
    ''' <summary>Closes every open document without saving, from the last down.</summary>
    Public Sub closeDocuments()
        For i As Integer = _wd.Documents.Count To 1 Step -1
            _wd.Documents.Item(i).Close(False)
        Next
    End Sub
End Class
