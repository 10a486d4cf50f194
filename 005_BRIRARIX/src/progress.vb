''' <summary>
''' Shows a progress grid of step rows, each with a result and a hidden integer id. The grid is
''' built on Load, so set_data only works once the form has loaded, because dt is Nothing until
''' then. Callers append a row through set_data and keep the id it returns. They then call set_data
''' again with append False and that id to rewrite the row's result. Buttons open score.txt under
''' root or wolog.log beside the executable through xdg-open, or close the form.
''' </summary>
Public Class progress
    Public dt As DataTable = Nothing
    Public root As String = ""
    Private Sub progress_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        dt = New DataTable
        Dim col As DataColumn
        col = New DataColumn
        col.ColumnName = "項目"
        dt.Columns.Add(col)
        col = New DataColumn
        col.ColumnName = "結果"
        dt.Columns.Add(col)
        col = New DataColumn
        col.ColumnName = "id"
        ' Typing id as Int32 makes max(id) compare numerically, so id 10 ranks above 9.
        col.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(col)
        Dim dv As DataView = dt.DefaultView
        dv.AllowDelete = False
        dv.AllowEdit = False
        dv.AllowNew = False
        gv.DataSource = dv
        ' Grid columns follow the order the DataTable columns were added, so index 0 is 項目 and
        ' index 2 is id.
        gv.Columns(0).Width = 170
        gv.Columns(2).Visible = False
    End Sub
   
    Public Function set_data(ByVal body As String, ByVal result As String, ByVal id As Integer, ByVal append As Boolean) As Integer
        If append Then
            Dim i As Integer = 0
            Try
                ' On an empty table max(id) yields DBNull, which Convert.ToInt32 rejects, so the
                ' catch starts numbering at 1; with ids 1 and 2 present, the new id is 3.
                i = Convert.ToInt32(dt.Compute("max(id)", ""))
                i += 1
            Catch ex As Exception
                i = 1
            End Try
            Dim drv As DataRow = dt.NewRow
            drv("id") = i
            drv("項目") = body
            drv("結果") = result
            dt.Rows.Add(drv)
            ' Lets the grid repaint while the caller keeps the UI thread busy.
            Application.DoEvents()
            Return i
        Else
            ' When no row has the given id, nothing changes and the call still returns -1.
            Dim drv As DataRow() = dt.Select("id=" & id)
            If drv.Length > 0 Then
                drv(0)("結果") = result
                Application.DoEvents()
            End If
        End If
        Return -1
    End Function
    Public Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b1.Click
        ' root ends with a path separator; Form2's folders end with \, which the opener must get as this machine's.
        System.Diagnostics.Process.Start("xdg-open", """" & (root & "score.txt").Replace("\"c, IO.Path.DirectorySeparatorChar) & """")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b3.Click
        Me.Close()
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b2.Click
        System.Diagnostics.Process.Start("xdg-open", """" & IO.Path.Combine(Application.StartupPath, "wolog.log") & """")
    End Sub

    Private Sub Panel2_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel2.Paint

    End Sub

    Private Sub gv_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles gv.CellContentClick

    End Sub
End Class
