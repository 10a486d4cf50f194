''' <summary>
''' The version dialog of the scoring programs' Form2: the file version of each program and library in
''' the program's folder.
''' </summary>
Public Class file_version
    Inherits System.Windows.Forms.Form

    Friend WithEvents list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

    Public Sub New()
        Text = "版本資訊"
        ClientSize = New System.Drawing.Size(420, 300)
        list.Columns.Add("檔案", 260)
        list.Columns.Add("版本", 140)
        Controls.Add(list)
        For Each f As String In IO.Directory.GetFiles(Application.StartupPath)
            Dim ext As String = IO.Path.GetExtension(f).ToLower
            If ext = ".exe" OrElse ext = ".dll" Then
                list.Items.Add(New ListViewItem(New String() {IO.Path.GetFileName(f), FileVersionInfo.GetVersionInfo(f).FileVersion}))
            End If
        Next
    End Sub
End Class
