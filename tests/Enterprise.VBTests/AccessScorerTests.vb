Imports Xunit

''' <summary>The Access scorers, BrameTo's CSFACCESS2016 (004) and VALVILIX's AccessScore (019), called directly.</summary>
Public Class AccessScorerTests
    ''' <summary>A form's control as the scorers read it late-bound: section, type and the property searched.</summary>
    Public Class Ctl
        Public Property Section As Integer
        Public Property ControlType As Integer
        Public Property Tag As String
    End Class

    Public Class Frm
        Public ReadOnly Property Controls As New List(Of Ctl)
    End Class

    Private Shared Function Form(ByVal ParamArray tags() As String) As Frm
        Dim f As New Frm
        For Each t As String In tags
            f.Controls.Add(New Ctl With {.Section = 0, .ControlType = 109, .Tag = t})
        Next
        Return f
    End Function

    <Fact>
    Public Sub BrameTo_getControl_part_FindsTheControlWhosePropertyHoldsEveryName()
        Dim scorer As New BrameTo.CSFACCESS2016
        ' Only the later name: not the control.
        Assert.Null(scorer.getControl_part(Form("price only"), 109, 0, "Tag", "qty^price"))
        ' The first control holds only the first name; the search goes on to the second, which holds both.
        Dim f As Frm = Form("qty only", "qty*price")
        Assert.Same(f.Controls(1), scorer.getControl_part(f, 109, 0, "Tag", "qty^price"))
    End Sub
End Class
