Namespace Finanzmanager.ViewModel.Usercontrols

    ''' <summary>
    ''' Base for switchable workspaces: each starts without focus and must provide isSwitchToView,
    ''' even if empty.
    ''' </summary>
    Public MustInherit Class WorkspaceBase
        Inherits ViewModel.Base.ViewModelBase

#Region "Variables"

        ''' <summary>
        ''' Backing field for HasFocus; the setter below stores the value without raising a property
        ''' change notification, so bound views are not told when focus changes.
        ''' </summary>
        Private _HasFocus As Boolean

#End Region

#Region "Constructor"

        Public Sub New(Name As String)
            MyBase.New(Name)
            HasFocus = False
        End Sub

        ''' <summary>
        ''' This overload differs from the one above only in passing a Unity container on to
        ''' ViewModelBase together with the name.
        ''' </summary>
        Public Sub New(Container As Microsoft.Practices.Unity.IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            HasFocus = False
        End Sub

#End Region


#Region "Properties"

        Public Property HasFocus As Boolean
            Get
                Return _HasFocus
            End Get
            Set(value As Boolean)
                _HasFocus = value
            End Set
        End Property

#End Region

#Region "Public Methods"

        Public MustOverride Sub isSwitchToView()

#End Region

    End Class

End Namespace
