' Code-behind for a record-entry user control. Validation errors raised by its text boxes disable
' CmdSave until every control that reported one has cleared. Pressing Enter outside txtNotiz runs
' the save command. On load, keyboard focus goes to TxtBetrag or TxtVer depending on a flag.
' ErrorControls is the state shared between the error handler and CmdSave's enabled flag.
Imports System.Windows.Controls

Namespace Finanzmanager.View.Usercontrols
Public Class NewRecord
    ''' <summary>
    ''' Holds each control that currently reports a validation error; CmdSave is re-enabled only
    ''' when this list is empty.
    ''' </summary>
    Private ErrorControls As New List(Of Object)

    Private Sub TextBox_Error(sender As Object, e As System.Windows.Controls.ValidationErrorEventArgs)
        If e.Action = ValidationErrorEventAction.Added Then
            CmdSave.IsEnabled = False
            ' The Contains check keeps a control listed once, even when it raises several errors.
            If ErrorControls.Contains(sender) = False Then ErrorControls.Add(sender)
        Else
            ' A removal is ignored while the control still reports a validation error (a replaced
            ' error is added before the old one is removed), so that control stays listed and Save
            ' stays disabled.
            If Not Validation.GetHasError(DirectCast(sender, System.Windows.DependencyObject)) Then
                ErrorControls.Remove(sender)
                If ErrorControls.Count = 0 Then CmdSave.IsEnabled = True
            End If
        End If
    End Sub


    Private Sub NewRecord_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' Skipped while txtNotiz has focus, so Enter is left to that box; the command runs only
        ' when the button is enabled and CanExecute agrees.
        If e.Key = Windows.Input.Key.Enter AndAlso txtNotiz.IsFocused = False AndAlso CmdSave.IsEnabled AndAlso CmdSave.Command.CanExecute(CmdSave.CommandParameter) Then
            CmdSave.Command.Execute(CmdSave.CommandParameter)
        End If
    End Sub

    Private Sub NewRecord_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' When TxtBetrag's SetIsFocused is True, it gets focus with its text selected; otherwise
        ' TxtVer does.
        If TxtBetrag.SetIsFocused = True Then
            TxtBetrag.Focus()
            TxtBetrag.SelectAll()
        Else
            TxtVer.Focus()
            TxtVer.SelectAll()
        End If
    End Sub

    Private Sub TxtBetrag_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles TxtBetrag.GotKeyboardFocus
        ' Selects the whole text on every keyboard focus, so typing replaces the value.
        DirectCast(sender, TextBox).SelectAll()
    End Sub
End Class
End Namespace
