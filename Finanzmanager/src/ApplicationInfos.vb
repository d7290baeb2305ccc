Namespace Finanzmanager
''' <summary>
''' Help to access the app information
''' </summary>
Partial Public Class Application

#Region "Methods"
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> Get
            ' Builds a new AssemblyInfo for the executing assembly on every access.
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

#End Region

End Class
End Namespace
