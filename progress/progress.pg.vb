Imports System.Runtime.CompilerServices

' The scoring programs reach the window's controls (lab, pg) as the designer declares them (Friend).
<Assembly: InternalsVisibleTo("LANNOVEX")>
<Assembly: InternalsVisibleTo("BRIRARIX")>
<Assembly: InternalsVisibleTo("BELSARIO")>
<Assembly: InternalsVisibleTo("VALVILIX")>
<Assembly: InternalsVisibleTo("Enterprise.VBTests")>

Partial Class progress
    ''' <summary>The bar the scorers move through the answer key's lines, under the title label.</summary>
    Friend WithEvents pg As System.Windows.Forms.ProgressBar

    Public Sub New()
        InitializeComponent()
        pg = New System.Windows.Forms.ProgressBar With {.Name = "pg", .Dock = DockStyle.Bottom, .Height = 10, .Maximum = 1000, .Style = ProgressBarStyle.Continuous}
        Panel1.Controls.Add(pg)
    End Sub
End Class
