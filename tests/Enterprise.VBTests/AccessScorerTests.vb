Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>BrameTo's CSFACCESS2016 (004) and VALVILIX's AccessScore (019): their control searches and their checks of
''' report and form layouts and of property words, called as their record loops call them, with Access played by the
''' Office stand-in.</summary>
Public Class AccessScorerTests
    ''' <summary>A report or form control, with what the checks read of it.</summary>
    Public Class Ctl
        Public Property Name As String = ""
        Public Property ControlType As Integer
        Public Property ControlSource As String = ""
        Public Property Caption As String = ""
        Public Property Value As Object = ""
        Public Property Section As Integer
        Public Property Top As Integer
        Public Property Height As Integer
        Public Property Tag As String = ""
    End Class

    ''' <summary>A form or report of the candidate's database, with its controls.</summary>
    Public Class Layout
        Inherits Access.AccessObject
        Public Property Controls As List(Of Ctl)
        Public Sub New(ByVal name As String, ByVal ParamArray controls() As Ctl)
            MyBase.New(name)
            Me.Controls = controls.ToList()
        End Sub
    End Class

    ''' <summary>A parameter query: its recordset's RecordCount is Rows.</summary>
    Public Class Query
        Public Property Parameters As New List(Of Ctl) From {New Ctl}
        Public Property Rows As Integer
        Public Recordsets As New List(Of Recordset)
        Public Function OpenRecordset() As Recordset
            Recordsets.Add(New Recordset With {.RecordCount = Rows})
            Return Recordsets.Last()
        End Function
    End Class

    Public Class Recordset
        Public Property RecordCount As Integer
        Public Closed As Boolean
        Public Sub Close()
            Closed = True
        End Sub
    End Class

    ''' <summary>Both scorers, each with the fields its record loop sets from the key record, on the Access application ac.
    ''' In the record, {0} and {1} stand for a text box and a label, named in each scorer's own words.</summary>
    Private Shared Function Scorers(ByVal ac As Access.Application, ByVal record As String) As Object()
        Dim all As Object() = {New BrameTo.CSFACCESS2016(), New VALVILIX.AccessScore()}
        For Each s As Object In all
            Dim f() As String = If(TypeOf s Is VALVILIX.AccessScore, String.Format(record, "文字方塊", "標籤"), String.Format(record, "textbox", "label")).Split("|"c)
            For Each kv In New Dictionary(Of String, Object) From {{"_ac2", ac}, {"_StrScore", f}, {"num", "第1題:"}, {"objType", f(4)},
                    {"objName", f(5)}, {"objSub", f(6)}, {"objSubName", f(7)}, {"propertyName", f(8)}, {"_Log", StreamWriter.Null}}
                s.GetType().GetField(kv.Key, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(s, kv.Value)
            Next
        Next
        Return all
    End Function

    <Fact>
    Public Sub BrameTo_getControl_part_FindsTheControlWhosePropertyHoldsEveryName()
        Dim scorer As New BrameTo.CSFACCESS2016
        Dim form = Function(tags() As String) New Layout("frm", tags.Select(Function(t) New Ctl With {.ControlType = 109, .Tag = t}).ToArray())
        ' Only the later name: not the control.
        Assert.Null(scorer.getControl_part(form({"price only"}), 109, 0, "Tag", "qty^price"))
        ' The first control holds only the first name; the search goes on to the second, which holds both.
        Dim f As Layout = form({"qty only", "qty*price"})
        Assert.Same(f.Controls(1), scorer.getControl_part(f, 109, 0, "Tag", "qty^price"))
    End Sub

    <Fact>
    Public Sub Report_TextBoxesAreFoundByTheirControlSource_AndEveryCheckClosesTheReport()
        Dim ac As New Access.Application
        For Each s As Object In Scorers(ac, "1|1|2|14|5|rptSales|2||Top|{0},=[Price] * [Qty]|{1},total")
            ac.Reports.Add(New Layout("rptSales", New Ctl With {.ControlType = 109, .ControlSource = "=[price]*[qty]", .Top = 0, .Height = 300},
                 New Ctl With {.ControlType = 100, .Caption = "Total:", .Top = 300, .Height = 200}))
            Assert.True(s.Compare14())
            Assert.Equal(0, ac.Reports.Count)
        Next
        ' A report is checked on Left only; with Top it passes, and is closed all the same.
        For Each s As Object In Scorers(ac, "1|1|2|15|5|rptSales|||Top|{1},name|{1},total")
            ac.Reports.Add(New Layout("rptSales", New Ctl With {.ControlType = 100, .Caption = "Name"}, New Ctl With {.ControlType = 100, .Caption = "Total"}))
            Assert.True(s.Compare15())
            Assert.Equal(0, ac.Reports.Count)
        Next
    End Sub

    <Fact>
    Public Sub Form_AMissingControlFailsTheOrderCheck_AndTheFormIsClosed()
        Dim ac As New Access.Application
        For Each s As Object In Scorers(ac, "1|1|2|15|4|frmOrder|||Top|{1},caption,name|{1},caption,total")
            ac.Forms.Add(New Layout("frmOrder", New Ctl With {.ControlType = 100, .Caption = "Name", .Top = 0, .Height = 300}))
            Assert.False(s.Compare15())
            Assert.Equal(0, ac.Forms.Count)
        Next
    End Sub

    <Fact>
    Public Sub ASingleExpectedWordIsTheWordTested()
        Dim field As New Ctl With {.Name = "Total"}
        For Each expected In {"total", "grade"}
            Dim s() As Object = Scorers(New Access.Application, "1|1|2|22|1|Score|field|Total|Name|" & expected)
            Assert.Equal(expected = "total", CBool(s(0).Compare22(field)))
            Assert.Equal(expected = "total", CBool(s(1).Compare22(field)))
            Assert.Equal(expected = "total", CBool(s(1).Compare13(field)))
        Next
    End Sub

    <Fact>
    Public Sub BrameTo_ALayoutOfOneControlPasses_AndTwoQueriesAreComparedWithEachOther()
        Dim form As New Layout("frmOrder", New Ctl With {.ControlType = 109, .Name = "txtTotal", .Top = 100, .Height = 300})
        Dim s As Object = Scorers(New Access.Application, "1|1|2|24|4|frmOrder||textbox,0|Name|txttotal|1")(0)
        Assert.True(s.Compare24(form))

        Dim q1 As New Query With {.Rows = 1}, q2 As New Query With {.Rows = 2}
        s = Scorers(New Access.Application, "1|1|2|23|1|qryOrders||null|RecordCount")(0)
        Assert.False(s.Compare23(q1, q2))
        Assert.True(q1.Recordsets.Concat(q2.Recordsets).All(Function(r) r.Closed))
    End Sub
End Class
