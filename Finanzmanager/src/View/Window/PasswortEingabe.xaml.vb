' Password entry window where pressing Enter in either password box acts like the accept button:
' the button's bound command is checked with the button's own CommandParameter and runs only if
' CanExecute allows it.
Imports System.Windows

Namespace Finanzmanager.View.Window
    Partial Public Class PasswortEingabe : Inherits Windows.Window

        ''' <summary>
        ''' Puts the caret in the first password box as soon as the window is shown, so typing can
        ''' start without a click.
        ''' </summary>
        Private Sub PasswortEingabe_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            Me.TxtPw.Focus()
        End Sub

        Private Sub TxtPw_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TxtPw.PreviewKeyDown
            If e.Key = Input.Key.Enter AndAlso Me.CmdÜbernehmen.Command.CanExecute(Me.CmdÜbernehmen.CommandParameter) Then
                Me.CmdÜbernehmen.Command.Execute(Me.CmdÜbernehmen.CommandParameter)
            End If
        End Sub

        Private Sub TxtPwReply_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TxtPwReply.PreviewKeyDown
            If e.Key = Input.Key.Enter AndAlso Me.CmdÜbernehmen.Command.CanExecute(Me.CmdÜbernehmen.CommandParameter) Then
                Me.CmdÜbernehmen.Command.Execute(Me.CmdÜbernehmen.CommandParameter)
            End If
        End Sub
    End Class
End Namespace
