' About window that binds to itself. It shows the product name and version, and language
' dictionaries resolved from the Unity container passed to the constructor. Clicked hyperlinks are
' opened through the system, and the button closes the window.
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.View.Window
Partial Public Class About
    Inherits Global.System.Windows.Window

    Private Property IUContainer As IUnityContainer
    Public ReadOnly Property WindowTitle As String
        Get
            Return My.Application.Info.ProductName
        End Get
    End Property
    Public ReadOnly Property Version As Version
        Get
            Return My.Application.Info.Version
        End Get
    End Property

    ''' <summary>
    ''' Resolves ILngRepository on every read and returns its Container, so it depends on
    ''' IUContainer having been set by the constructor.
    ''' </summary>
    Public ReadOnly Property lngDict() As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Dim lngRepository = IUContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)()
            Return lngRepository.Container
        End Get
    End Property


    Private Sub Hyperlink_RequestNavigate(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        If IsNothing(e.Uri) Then Exit Sub
        If String.IsNullOrEmpty(e.Uri.OriginalString) = False Then
            Dim link = e.Uri.OriginalString
            ' Process.Start hands the link's original string to the system's default handler;
            ' Handled is set only when a link was started.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(link))
            e.Handled = True
        End If
    End Sub


    Private Sub Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Sub New(IUContainer As IUnityContainer)
        InitializeComponent()
        Me.IUContainer = IUContainer
        ' The window is its own DataContext, so XAML bindings reach WindowTitle, Version and
        ' lngDict.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
