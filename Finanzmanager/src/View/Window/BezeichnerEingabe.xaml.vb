' Input dialog that focuses TxtEingabeBox when loaded and lets Enter in that box run the
' CmdÜbernehmen command.
Imports System.Windows

Namespace Finanzmanager.View.Window
Public Class BezeichnerEingabe
    Private Sub TxtPw_PreviewKeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles TxtEingabeBox.PreviewKeyDown
        ' PreviewKeyDown fires before the text box handles the key; the command runs only when
        ' CanExecute allows it for the button's parameter.
        If e.Key = Windows.Input.Key.Enter AndAlso CmdÜbernehmen.Command.CanExecute(CmdÜbernehmen.CommandParameter) Then
            CmdÜbernehmen.Command.Execute(CmdÜbernehmen.CommandParameter)
        End If
    End Sub

    Private Sub BezeichnerEingabe_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TxtEingabeBox.Focus()
    End Sub

    ''' <summary>
    ''' Initialisiert eine neue Instanz der <see cref="BezeichnerEingabe" />-Klasse.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
