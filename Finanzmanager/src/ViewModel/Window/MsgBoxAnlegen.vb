' Drives the startup dialog shown when no database is found, offering to create a new database
' file, open an existing one, or quit. Each button runs CommandFired, which dispatches to NewDB or
' OpenDB and then closes the view. The outcome is left in GetDialogResult, and for New and Open
' the chosen file path is left in GetDatabasePath, for the code that showed the dialog to read
' after it closes.
Imports Finanzmanager.Funktionen.Allgemeines
Imports Microsoft.Practices.Unity
Imports Finanzmanager.PrivateTypes.Enum

Namespace Finanzmanager.ViewModel.Window
    Public Class MsgBoxAnlegen
        Inherits Base.ViewModelBase
        Public Sub New(UnityContainer As IUnityContainer, Name As String)
            MyBase.New(UnityContainer, Name)
            CreateCommands()
        End Sub
#Region "Properties"
        Public ReadOnly Property DisplayMessage As String
            Get
                ' The localized text falls back to a German default that describes the three
                ' buttons.
                Return lng.GetValue("MsgBoxAnlegen", "LblContent", "Es wurde keine Datenbank gefunden." & vbCrLf & "Um eine neue Datenbank anzulegen, benutzen Sie bitte die Schaltfläche ''Neue Datenbank anlegen''." & vbCrLf & "Wenn Sie eine bestehende Datenbank öffnen möchten, nutzen Sie bitte die Schaltfläche ''Datenbank öffnen''." & vbCrLf & "Die Schaltfläche ''Beenden''schließt das Programm.")
            End Get
        End Property

        Public ReadOnly Property GetDialogResult As WindowResults = WindowResults.Close
        ''' <summary>
        ''' This stays empty unless the user picks a file in NewDB or OpenDB.
        ''' </summary>
        Public ReadOnly Property GetDatabasePath As String = String.Empty

#End Region
#Region "Commands"
        Protected Sub CommandFired(CommandTag As Object)
            ' Each recognized tag sets the dialog result; CmdClose sets it to Close directly.
            Select Case CStr(CommandTag)
                Case "CmdNewDB"
                    NewDB()
                Case "CmdOpenDB"
                    OpenDB()
                Case "CmdClose"
                    CloseView = True
                    _GetDialogResult = WindowResults.Close
            End Select

            ' Any non-Nothing tag closes the dialog after its handler has run, so whatever NewDB
            ' or OpenDB set, including Error and Abort, is the final result; a Nothing tag matches
            ' no case and leaves the dialog open.
            If Not IsNothing(CommandTag) Then CloseView = True
        End Sub
#End Region
#Region "Methods"
        Private Sub CreateCommands()

            Dim CommandAction As New Action(Of Object)(AddressOf CommandFired)

            ' Button captions are localized, and the command keys match the tags CommandFired
            ' checks.
            _Commands.Add("CmdNewDB", New PrivateTypes.Class.Command("CmdNewDB", lng.GetValue("MsgBoxAnlegen", "CmdNewDB", "Neue Datenbank anlegen"), New Special.RelayCommand(CommandAction, Nothing)))
            _Commands.Add("CmdOpenDB", New PrivateTypes.Class.Command("CmdOpenDB", lng.GetValue("MsgBoxAnlegen", "CmdOpenDB", "Datenbank öffnen"), New Special.RelayCommand(CommandAction, Nothing)))
            _Commands.Add("CmdClose", New PrivateTypes.Class.Command("CmdClose", lng.GetValue("Global", "CmdClose", "Beenden"), New Special.RelayCommand(CommandAction, Nothing)))
        End Sub

        Private Sub NewDB()
            Dim SaveFileDialog1 As New Microsoft.Win32.SaveFileDialog

            With SaveFileDialog1
                .InitialDirectory = My.Application.Info.DirectoryPath
                .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
                .FilterIndex = 1
                .RestoreDirectory = True

                If .ShowDialog = True Then
                    ' An existing file at the chosen path is deleted, so the returned path refers
                    ' to no prior database; if the delete fails, the error goes to the global
                    ' handler, the result becomes Error and no path is stored.
                    If IO.File.Exists(.FileName) Then
                        Try
                            IO.File.Delete(.FileName)
                        Catch xex As Exception
                            Application.GlobalExceptionHandler(CreateNewException(lng.GetValue("MsgBoxAnlegen", "CreateNewError", "Beim Ersetzen der Datenbank ist ein Fehler aufgetreten."), xex))
                            _GetDialogResult = WindowResults.Error
                            Exit Sub
                        End Try
                    End If
                    _GetDatabasePath = .FileName
                    _GetDialogResult = WindowResults.New
                Else
                    ' Cancelling the save dialog asks whether to fall back to a standard database:
                    ' Yes gives Abort and No gives Close.
                    If MsgBox(lng.GetValue("MsgBoxAnlegen", "CreateCancel", "Es wurde keine Datenbank angelegt." & vbCrLf & "Soll eine Standarddatenbank  angelegt werden?" & vbCrLf & "Mit ''Ja'' wird eine Datenbank generiert und ''Nein'' beendet das Programm.."), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        _GetDialogResult = WindowResults.Abort
                    Else
                        _GetDialogResult = WindowResults.Close
                    End If
                End If
            End With
        End Sub

        Private Sub OpenDB()
            Dim OpenFileDialog1 As New Microsoft.Win32.OpenFileDialog

            With OpenFileDialog1
                .InitialDirectory = My.Application.Info.DirectoryPath
                .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
                ' FileName is cleared so no earlier name is preselected in the dialog.
                .FileName = ""
                .FilterIndex = 1
                .RestoreDirectory = True

                If .ShowDialog = True Then
                    ' The path is stored as chosen; whether the file is a usable database is not
                    ' checked here.
                    _GetDatabasePath = .FileName
                    _GetDialogResult = WindowResults.Open
                Else
                    ' Cancelling the open dialog brings up the same prompt, with the same Yes and
                    ' No results as in NewDB.
                    If MsgBox(lng.GetValue("MsgBoxAnlegen", "CreateCancel", "Es wurde keine Datenbank angelegt." & vbCrLf & "Soll eine Standarddatenbank  angelegt werden?" & vbCrLf & "Mit ''Ja'' wird eine Datenbank generiert und ''Nein'' beendet das Programm.."), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        _GetDialogResult = WindowResults.Abort
                    Else
                        _GetDialogResult = WindowResults.Close
                    End If
                End If
            End With
        End Sub

#End Region
    End Class
End Namespace
