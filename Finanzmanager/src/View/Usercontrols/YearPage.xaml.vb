Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Finanzmanager.View.Usercontrols
    Public Class YearPage

#Region "Sub New"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="YearPage" /> class.
        ''' </summary>
        Public Sub New()

            'Dieser Aufruf ist erforderlich.
            InitializeComponent()

            'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Either change of the all-users option closes the popup, so picking a view dismisses it.
        ''' </summary>
        Private Sub RdbAllUser_Checked(sender As Object, e As RoutedEventArgs) Handles RdbAllUser.Checked
            popupChangeView.IsOpen = False
        End Sub

        Private Sub RdbAllUser_Unchecked(sender As Object, e As RoutedEventArgs) Handles RdbAllUser.Unchecked
            popupChangeView.IsOpen = False
        End Sub

#End Region

#Region "Events"

        Private Sub YearPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Dim sb As Storyboard

            ' Same fly-in as the other pages; skipped when the resource cannot be found.
            sb = TryFindResource("UserControlFlyIn")
            If (Not IsNothing(sb)) Then
                sb.Begin(Me)
            End If
        End Sub

        Private Sub ChangeView_Click(sender As Object, e As RoutedEventArgs)
            'Popup solently for all users
            popupChangeView.IsOpen = True
        End Sub

#End Region

    End Class

End Namespace
