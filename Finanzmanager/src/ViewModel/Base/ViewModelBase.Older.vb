Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Base
    ''' <summary>
    ''' What the view models of the older generation (start Application.2) read from their base: the
    ''' container they are given and the program repository registered in it.
    ''' </summary>
    Partial Public Class ViewModelBase

        Public Sub New(Container As IUnityContainer, Name As String)
            MyBase.New(Name, Container)
            _AttachedCommands = AttachedCommands
        End Sub

        Public ReadOnly Property Repository As Data.Repositories.Repository
            Get
                Return IUContainer.Resolve(Of Data.Repositories.Repository)()
            End Get
        End Property

        Public ReadOnly Property ProgrammInfos As PrivateTypes.Class.ProgrammInfos
            Get
                Return Repository.ProgrammInfos
            End Get
        End Property

        Public ReadOnly Property Datenbank As PrivateTypes.Class.DatenbankInfo
            Get
                Return Repository.Datenbank
            End Get
        End Property
    End Class
End Namespace
