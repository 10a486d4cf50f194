' Stand-in for the Access database engine: System.Data.OleDb over the Jet library (SQLite). Each consuming
' VB project compiles this file (it wins over System.Data.dll's types) and references Jet.csproj.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Inherits Jet.JetConnection
        Public Sub New()
        End Sub
        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

    Public Class OleDbCommand
        Inherits Jet.JetCommand(Of OleDbConnection, OleDbParameterCollection)
        Public Sub New()
        End Sub
        Public Sub New(ByVal cmdText As String)
            MyBase.New(cmdText)
        End Sub
        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            MyBase.New(cmdText, connection)
        End Sub
    End Class

    Public Class OleDbParameter
        Inherits Jet.JetParameter
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String, ByVal value As Object)
            MyBase.New(name, value)
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits Jet.JetParameterCollection(Of OleDbParameter)
    End Class
End Namespace
