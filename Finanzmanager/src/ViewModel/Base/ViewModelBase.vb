Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Base
    ''' <summary>
    ''' Base of the VB view models: the C# ViewModelBase (its successor) with the VB constructor
    ''' (name only; the container is the application's), the VB commands and the program infos
    ''' whose events the view models handle.
    ''' </summary>
    Partial Public Class ViewModelBase
        Inherits Global.Finanzmanager.ViewModel.ViewModelBase

        Protected WithEvents _ProgramInfos As Repositories.ProgramInfo
        Protected ReadOnly _Commands As New Dictionary(Of String, CustomTypes.Command)
        Protected ReadOnly _AttachedCommands As Dictionary(Of String, AttachedCommandBehavior.SimpleCommand)

        Public Sub New(Name As String)
            MyBase.New(Name, Application.IUContainer)
            _AttachedCommands = AttachedCommands
            If Not IsNothing(IUContainer) Then _ProgramInfos = ProgramInfo
        End Sub

        ''' <summary>
        ''' The VB generation's database information (path, connection string of the database).
        ''' </summary>
        Public Shadows ReadOnly Property DatabaseInfo As Repositories.DatabaseInfo
            Get
                Return IUContainer.Resolve(Of Repositories.DatabaseInfo)()
            End Get
        End Property

        Public Shadows ReadOnly Property Commands As Dictionary(Of String, CustomTypes.Command)
            Get
                Return _Commands
            End Get
        End Property
    End Class
End Namespace
