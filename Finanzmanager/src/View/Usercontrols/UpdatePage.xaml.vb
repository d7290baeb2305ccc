Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Finanzmanager.View.Usercontrols

    Public Class UpdatePage

        ''' <summary>
        ''' Initializes a new instance of the <see cref="UpdatePage" /> class.
        ''' </summary>
        Public Sub New()

            'Dieser Aufruf ist erforderlich.
            InitializeComponent()

            'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        End Sub

#Region "Events"

        ''' <summary>
        ''' Handles the Loaded event of the UpdatePage control.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
        Private Sub UpdatePage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

            Dim sb As Storyboard

            ' Without a UserControlFlyIn resource in scope, the page simply appears without the
            ' fly-in animation.
            sb = TryFindResource("UserControlFlyIn")
            If (Not IsNothing(sb)) Then
                ' The storyboard begins with this control as its containing object, so its named
                ' targets resolve within this page.
                sb.Begin(Me)
            End If

        End Sub

#End Region

    End Class

End Namespace
