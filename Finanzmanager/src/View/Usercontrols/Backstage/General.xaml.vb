' Code-behind for a backstage page that plays the fly-in storyboard on load and passes hyperlink
' targets to Process.Start to open them outside the application.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Diagnostics
Imports System.Windows.Navigation
Imports Fluent
Namespace Finanzmanager.View.Usercontrols.Backstage
    ''' <summary>
    ''' Interaktionslogik für General.xaml
    ''' </summary>
    Partial Public Class General : Inherits System.Windows.Controls.UserControl

        Private Sub General_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            Dim Story As Animation.Storyboard = CType(TryFindResource("UserControlFlyIn"), Animation.Storyboard)
            If Not IsNothing(Story) Then Story.Begin(Me)
        End Sub

        Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
            If Not e.Uri Is Nothing Then
                If Not String.IsNullOrEmpty(e.Uri.OriginalString) Then
                    ' OriginalString keeps the link exactly as written in the markup, not the
                    ' normalised form of the Uri.
                    Dim uriToLaunch As String = e.Uri.OriginalString
                    Process.Start(New ProcessStartInfo(uriToLaunch))
                    ' Marking the event handled stops it from being routed further. A link with no
                    ' URI or empty text is left unhandled.
                    e.Handled = True
                End If
            End If
        End Sub

    End Class

End Namespace
