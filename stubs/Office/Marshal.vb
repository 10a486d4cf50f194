' Stand-in for the COM release calls of System.Runtime.InteropServices.Marshal. The Office applications are
' the managed stand-ins of stubs/Office and hold no COM reference, which Mono's Marshal rejects ("Value must
' be a Com object"); releasing one leaves no reference, so 0. Each consuming VB project compiles this file
' (a source type wins over mscorlib's; Friend, so that it stays inside), as it does stubs/Jet/OleDb.vb.
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function

        Public Shared Function FinalReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
