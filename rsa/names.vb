' The other names the parts use for the answer-key reader BELVIFEN_rsa.anw.

Namespace LANNOVEX_rsa
    ''' <summary>
    ''' Each of these classes only gives BELVIFEN_rsa.anw another name. Both constructors pass
    ''' straight to the base, so keys are read and coded the same way under every namespace.
    ''' </summary>
    Public Class anw
        Inherits BELVIFEN_rsa.anw
        Public Sub New()
        End Sub
        ''' <summary>
        ''' VB constructors are not inherited, so the coding constructor is declared again here.
        ''' Without it, New(mode, src, dst, subject) could not be called through this name.
        ''' </summary>
        Public Sub New(ByVal mode As Integer, ByVal src As String, ByVal dst As String, ByVal subject As String)
            MyBase.New(mode, src, dst, subject)
        End Sub
    End Class
End Namespace

Namespace BRIRARIX_rsa
    ''' <summary>
    ''' BrirarixTests codes its keys through this name, with mode 1.
    ''' </summary>
    Public Class anw
        Inherits BELVIFEN_rsa.anw
        Public Sub New()
        End Sub
        Public Sub New(ByVal mode As Integer, ByVal src As String, ByVal dst As String, ByVal subject As String)
            MyBase.New(mode, src, dst, subject)
        End Sub
    End Class
End Namespace

Namespace BELVIFEN2016_rsa
    Public Class anw
        Inherits BELVIFEN_rsa.anw
        Public Sub New()
        End Sub
        ''' <summary>
        ''' This is the same pass-through as in the other namespaces. exec_code and err_msg come
        ''' from the base.
        ''' </summary>
        Public Sub New(ByVal mode As Integer, ByVal src As String, ByVal dst As String, ByVal subject As String)
            MyBase.New(mode, src, dst, subject)
        End Sub
    End Class
End Namespace

Namespace CSF_rsa
    Public Class anw
        Inherits BELVIFEN_rsa.anw
        Public Sub New()
        End Sub
        Public Sub New(ByVal mode As Integer, ByVal src As String, ByVal dst As String, ByVal subject As String)
            MyBase.New(mode, src, dst, subject)
        End Sub
    End Class
End Namespace
