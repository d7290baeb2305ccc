' Holds a Version and a ReverseBookDate, defaulting to version 0.0.0.0.
Namespace Finanzmanager.Contracts.Publictypes
    Public Class DatabaseInfo
        Public Sub New()
            Version = New Version(0, 0, 0, 0)
            ' The string is converted to a DateTime at runtime by culture-dependent date parsing.
            ReverseBookDate = "1.1.1900"
        End Sub

        Public Property Version As Version
        Public Property ReverseBookDate As DateTime
    End Class
End Namespace
