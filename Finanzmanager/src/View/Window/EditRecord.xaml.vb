' Code-behind for a record-editing window. It keeps Save disabled while any input control reports
' a validation error, and lets Enter run the save command. On load, it shrinks the grid rows of
' hidden fields and moves the buttons to fill the gaps. It also selects field text on focus. Enter
' saves only while error tracking has left the button enabled.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Contracts.Utils
Imports Contracts.Finance

Namespace Finanzmanager.View.Window
Public Class EditRecord

    'Mit ErrorControls wird das aktiviert/deaktiviert des Speicher-Buttons verwaltet.
    Dim ErrorControls As New List(Of Object)

    ''' <summary>
    ''' Added disables Save and lists the sender once. Save re-enables only when the list empties.
    ''' For example, with two invalid boxes, clearing one leaves a count of 1, so Save stays
    ''' disabled.
    ''' </summary>
    Private Sub TextBox_Error(ByVal sender As Object, ByVal e As System.Windows.Controls.ValidationErrorEventArgs)
        If e.Action = ValidationErrorEventAction.Added Then
            CmdSave.IsEnabled = False
            If ErrorControls.Contains(sender) = False Then
                ErrorControls.Add(sender)
            End If
        Else
            ' A Removed while the sender still has an error (one error replaced by another) is
            ' ignored. The sender then stays listed and Save stays disabled.
            If Validation.GetHasError(CType(sender, DependencyObject)) Then
                Exit Sub
            Else
                ErrorControls.Remove(sender)
                If ErrorControls.Count = 0 Then
                    CmdSave.IsEnabled = True
                End If
            End If
        End If
    End Sub
    Private Sub EditRecord_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' Enter in txtNotiz never saves. Elsewhere it runs the button's command with its parameter
        ' instead of raising a click.
        If e.Key = Key.Enter AndAlso Me.txtNotiz.IsFocused = False AndAlso Me.CmdSave.IsEnabled Then
            Me.CmdSave.Command.Execute(Me.CmdSave.CommandParameter)
        End If
    End Sub

    Private Sub EditRecord_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' A hidden or collapsed name field gets a zero-height row, and the buttons are moved to
        ' rows 3 and 2 so no empty space remains.
        If Me.txtBezeichnung.Visibility = Visibility.Collapsed OrElse (Me.txtBezeichnung.Visibility = Visibility.Hidden) Then
            Me.RowBezeichner.Height = New GridLength(0)
            Grid.SetRow(Me.CmdCancel, 3)
            Grid.SetRow(Me.CmdSave, 2)
        End If
        If Me.txtBetrag.Visibility = Visibility.Collapsed OrElse (Me.txtBetrag.Visibility = Visibility.Hidden) Then
            Me.RowBetrag.Height = New GridLength(0)
        End If
        If Me.DtpDatum.Visibility = Visibility.Collapsed OrElse (Me.DtpDatum.Visibility = Visibility.Hidden) Then
            Me.RowDatum.Height = New GridLength(0)
        End If
        ' Without the income button, the expense button's margin is dropped so it sits flush.
        If Me.RdbEinnahme.Visibility = Visibility.Collapsed OrElse (Me.RdbEinnahme.Visibility = Visibility.Hidden) Then
            Me.RdbAusgabe.Margin = New Thickness(0)
        End If
    End Sub
    ''' <summary>
    ''' Selecting all on focus lets typing replace the whole value.
    ''' </summary>
    Private Sub txtBetrag_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtBetrag.GotFocus
        Me.txtBetrag.SelectAll()
    End Sub
    Private Sub txtBezeichnung_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtBezeichnung.GotFocus
        Me.txtBezeichnung.SelectAll()
    End Sub
    ''' <summary>
    ''' Unlike the other fields, this one reacts to keyboard focus.
    ''' </summary>
    Private Sub txtVerwendungszweck_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles txtVerwendungszweck.GotKeyboardFocus
        Me.txtVerwendungszweck.SelectAll()
    End Sub
End Class
End Namespace
