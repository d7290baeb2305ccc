' Code-behind for a backstage page that plays the UserControlFlyIn storyboard after loading.
Imports System.Windows
Imports System.Windows.Controls
Namespace Finanzmanager.View.Usercontrols.Backstage
    ''' <summary>
    ''' Interaktionslogik für ProgramSettings.xaml
    ''' </summary>
    Partial Public Class ProgramSettings : Inherits System.Windows.Controls.UserControl

        Private Sub ProgramSettings_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            ' TryFindResource searches this control, its ancestors and the application resources,
            ' and returns Nothing rather than throwing when the key is missing, which is what the
            ' IsNothing check depends on.
            Dim Story As Animation.Storyboard = CType(TryFindResource("UserControlFlyIn"), Animation.Storyboard)
            If Not IsNothing(Story) Then Story.Begin(Me)
        End Sub

    End Class
End Namespace
