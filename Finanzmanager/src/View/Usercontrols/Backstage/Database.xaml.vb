' Code-behind for a backstage page that plays the UserControlFlyIn storyboard once loaded, and
' skips the animation when that resource cannot be found.
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.View.Usercontrols.Backstage
    ''' <summary>
    ''' Interaktionslogik für Database.xaml
    ''' </summary>
    Partial Public Class Database : Inherits System.Windows.Controls.UserControl

        Private Sub Database_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            Dim Story As Animation.Storyboard = CType(TryFindResource("UserControlFlyIn"), Animation.Storyboard)
            If Not IsNothing(Story) Then Story.Begin(Me)
        End Sub

    End Class

End Namespace
