' Stand-in for ActiveX Data Objects (ADODB), over the Access database stand-in's System.Data.OleDb (OleDb.vb).
' A consuming VB project compiles this file beside OleDb.vb. Only what 019 holds: a connection, a client-side
' recordset's state, and a command run with "?" values.
Namespace ADODB
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Friend Db As System.Data.OleDb.OleDbConnection
        Public Property ConnectionString As String
        Public Sub Open()
            Db = New System.Data.OleDb.OleDbConnection(ConnectionString)
            Db.Open()
        End Sub
        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Db IsNot Nothing AndAlso Db.State = ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property
        Public Sub Close()
            Db.Close()
        End Sub
    End Class

    Public Class Recordset
        Public Property CursorLocation As CursorLocationEnum
        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property
        Public Sub Close()
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String
        ''' <summary>Runs CommandText on ActiveConnection, Parameters (an array) filling its "?" markers in order.</summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim cmd As New System.Data.OleDb.OleDbCommand(CommandText, ActiveConnection.Db)
            If Parameters IsNot Nothing Then
                For Each value As Object In CType(Parameters, Object())
                    cmd.Parameters.AddWithValue("?", value)
                Next
            End If
            RecordsAffected = cmd.ExecuteNonQuery()
            Return New Recordset
        End Function
    End Class
End Namespace
