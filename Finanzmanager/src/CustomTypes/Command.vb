' Wraps a WPF ICommand together with a display name and a free tag object; only the command must
' be set when constructing.
Namespace Finanzmanager.CustomTypes
Public Class Command
    Public Sub New(CommandTag As Object, DisplayName As String, Command As Windows.Input.ICommand)
        If IsNothing(Command) Then Throw New System.Exception("Command nicht gesetzt!")

        Me.DisplayName = DisplayName
        Me.CommandTag = CommandTag
        Me.Command = Command
    End Sub

    Public Property Command As Windows.Input.ICommand
    Public Property DisplayName As String = String.Empty
    Public Property CommandTag As Object = Nothing
End Class
End Namespace
