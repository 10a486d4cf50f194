' The Office 2021 scorers that Module1 and Form2 call: the BrameTo 2016 scorers, whose members are the same.

Namespace Global.BRIRARIXScore
    Public Class CSFEXCEL2021
        Inherits BrameTo.CSFEXCEL2016
    End Class

    Public Class CSFWORD2021
        Inherits BrameTo.CSFWORD2016
    End Class

    Public Class CSFPPT2021
        Inherits BrameTo.CSFPPT2016
    End Class
End Namespace
