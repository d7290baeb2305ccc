' Backs a database settings panel that shows the database version, its file size against a maximum
' and whether it is password protected, with commands to close the panel, compress the database
' and change its password. The constructor builds the commands and then calls SetPSM. SetPSM sets
' the status text, its colour and isPasswort4DBSet. ChangePassword reads that flag to decide
' whether the current password must be confirmed first, and calls SetPSM again once a change
' attempt ends. CanChangePW is cleared while a change is running and restored afterwards, and it
' feeds the CanExecute of the change command.
Imports System.IO
Imports System.Windows.Media
Imports Contracts
Imports Finanzmanager.Funktionen
Imports Contracts.Xml
Imports Finanzmanager.Datenbank

Namespace Finanzmanager.ViewModel.Usercontrols
Public Class ManageDatabaseGeneral
    Inherits Base.ViewModelBase

    ''' <summary>
    ''' Status text and brush for the password state. SetPSM replaces both, including on error.
    ''' </summary>
    Private _PSM As String = String.Empty
    Private _PSMColor As New Windows.Media.SolidColorBrush(Colors.Black)
    ''' <summary>
    ''' Written only by SetPSM. If the protection check throws, it keeps its previous value.
    ''' </summary>
    Private Property isPasswort4DBSet As Boolean = False
    ''' <summary>
    ''' Returned by the CanExecute delegate of CmdChange.
    ''' </summary>
    Public Property CanChangePW As Boolean


    ''' <summary>
    ''' Commands are created before SetPSM runs. CanChangePW is set last, so the change command
    ''' starts enabled.
    ''' </summary>
    Public Sub New(Container As Microsoft.Practices.Unity.IUnityContainer, Name As String)
        MyBase.New(Container, Name)

        CreateCommands()
        SetPSM()
        Me.CanChangePW = True
    End Sub

#Region " Properties "
    Public Property PSM As String
        Get
            Return Me._PSM
        End Get
        Set(value As String)
            Me._PSM = value
            ' Raising the notification after the assignment lets bound views read the new text.
            OnPropertyChanged("PSM")
        End Set
    End Property
    Public Property PSMColor As Windows.Media.SolidColorBrush
        Get
            Return Me._PSMColor
        End Get
        Set(value As Windows.Media.SolidColorBrush)
            Me._PSMColor = value
            OnPropertyChanged("PSMColor")
        End Set
    End Property
    Public ReadOnly Property DBVersion As String
        Get
            Return Me.Datenbank.DatabaseInfos.Version.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Only the percentage comes from the file on disk; the size text itself is Datenbank.Größe.
    ''' For example, a file of 52,428,800 bytes is 50 MB, and with MaxSize 200 the result is "Größe
    ''' (25.00%)", using the current culture's decimal separator. If the path is blank or the file
    ''' is missing, SizeMB stays 0.
    ''' </summary>
    Public ReadOnly Property DBSize As String
        Get
            Dim SizeMB As Double
            Dim Prozent As Double
            If Not String.IsNullOrWhiteSpace(Me.Datenbank.Pfad) AndAlso File.Exists(Me.Datenbank.Pfad) Then
                Dim DBFile As New FileInfo(Me.Datenbank.Pfad)
                SizeMB = DBFile.Length / 1024 / 1024
            End If
            Prozent = SizeMB / Me.Datenbank.MaxSize * 100
            Return Me.Datenbank.Größe & " (" & String.Format("{0:F}", Prozent) & "%)"
        End Get
    End Property
#End Region

#Region " Functions "
    ''' <summary>
    ''' CmdClose, CmdChange and CmdCompress all route to CommandFired, which dispatches on the
    ''' parameter as a string. Only CmdChange has a CanExecute condition.
    ''' </summary>
    Private Sub CreateCommands()
        Me._Commands.Clear()
        Dim CmdFired As New System.Action(Of Object)(AddressOf Me.CommandFired)
        Me._Commands.Add("CmdClose", New PrivateTypes.Class.Command("CmdClose", lng.GetValue("Global", "CmdClose", "Beenden"), New Special.RelayCommand(CmdFired, Nothing)))
        Me._Commands.Add("CmdChange", New PrivateTypes.Class.Command("CmdChange", lng.GetValue("Global", "CmdChange", "Ändern"), New Special.RelayCommand(CmdFired, Function() (Me.CanChangePW))))
        Me._Commands.Add("CmdCompress", New PrivateTypes.Class.Command("CmdCompress", lng.GetValue("ManageDatabaseGeneral", "CmdCompress", "Komprimieren"), New Special.RelayCommand(CmdFired, Nothing)))
    End Sub
    Private Sub CommandFired(ByVal CommandTag As Object)
        ' A Nothing parameter is ignored.
        If IsNothing(CommandTag) = True Then Exit Sub
        Select Case CType(CommandTag, String)
            Case "CmdClose"
                Me.CloseView = True
            Case "CmdChange"
                ' Disabling the command first stops a second change from starting while the
                ' dialogs are open. The Finally in ChangePassword turns it back on.
                Me.CanChangePW = False
                ChangePassword()
            Case "CmdCompress"
                Try
                    ' Compresses the file in place, using the same path as source and target and
                    ' the current password. Afterwards the status bar is updated and DBSize is
                    ' re-raised to show the new size. On failure the size is not refreshed.
                    Me.IUContainer.Resolve(Of Datenbank.General.Datenbank)().CompressDatabase(Me.Datenbank.Pfad, Me.Datenbank.Pfad, Me.Datenbank.Passwort)
                    Me.IUContainer.Resolve(Of ViewModel.Control.Statusbalken)().ReportUpdate()
                    OnPropertyChanged("DBSize")
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    Application.GlobalExceptionHandler(CreateNewException("Class[ViewModelManageDatabaseGeneral] Function[CommandFired]", ex))
                End Try
        End Select
    End Sub
    ''' <summary>
    ''' The check uses Repository.Datenbank.Pfad. Green means protected and red means unprotected or
    ''' an error.
    ''' </summary>
    Private Sub SetPSM()
        Try
            If Me.IUContainer.Resolve(Of Datenbank.General.Datenbank)().HasDatabasePassword(Repository.Datenbank.Pfad) = True Then
                Me.isPasswort4DBSet = True
                Me.PSM = lng.GetValue("ManageDatabaseGeneral", "PSMProteced", "Datenbank passwortgeschützt!")
                Me.PSMColor = New Windows.Media.SolidColorBrush(Colors.DarkGreen)
            Else
                Me.isPasswort4DBSet = False
                Me.PSM = lng.GetValue("ManageDatabaseGeneral", "PSMNotProtected", "Datenbank nicht passwortgeschützt!")
                Me.PSMColor = New Windows.Media.SolidColorBrush(Colors.DarkRed)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(CreateNewException("Class[ManageDatabaseGeneral]  Function[SetPSM]", ex))
            Me.PSM = "Error"
            Me.PSMColor = New Windows.Media.SolidColorBrush(Colors.DarkRed)
        End Try
    End Sub
    ''' <summary>
    ''' Works in two steps. If the database is protected, one dialog asks for the current password
    ''' and compares it with the in-memory Datenbank.Passwort. A cancel or a mismatch exits early. A
    ''' second dialog then asks for the new password twice, and per its message an empty entry means
    ''' no password.
    ''' </summary>
    Private Sub ChangePassword()
        Try
            Dim WorkViewModel As ViewModel.Window.PasswortEingabe
            If Me.isPasswort4DBSet = True Then
                'Passwort abfragen
                WorkViewModel = Me.IUContainer.Resolve(Of ViewModel.Window.PasswortEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("ManageDatabaseGeneral", "EnterPWTitle", "Datenbankpasswort")))
                With WorkViewModel
                    .Meldung = lng.GetValue("ManageDatabaseGeneral", "EnterPW", "Bitte geben Sie das Kennwort für die Datenbank ein.")
                    .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                    .PasswortBox2Visible = Windows.Visibility.Collapsed
                    .SonderzeichenVerbieten = True
                    ' Same blocked set as the new-password dialog below, passed together with
                    ' SonderzeichenVerbieten.
                    .BlockChars = "[';§\$\^°µ~\|#€]"
                End With
                Me.IUContainer.Resolve(Of Special.WindowController)().ShowDialog(WorkViewModel, Nothing)
                ' Only an Apply result continues; any other result ends the change.
                If WorkViewModel.GetDialogResult = PrivateTypes.Enum.WindowResults.Apply Then
                    'Passwort überprüfen
                    If Not Me.Datenbank.Passwort = WorkViewModel.Passwort Then
                        MsgBox(lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt."), MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
            'Neues Passwort abfragen
            WorkViewModel = Me.IUContainer.Resolve(Of ViewModel.Window.PasswortEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("ManageDatabaseGeneral", "EnterPWTitle", "Datenbankpasswort")))
            With WorkViewModel
                .Meldung = lng.GetValue("ManageDatabaseGeneral", "EnterNewPW", "Geben Sie nun das neue Kennwort für die Datenbank ein." & vbCrLf & "Falls Sie kein Passwort einrichten wollen, so lassen Sie bitte das Eingabefeld leer.")
                .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                .LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:")
                .PasswortBox2Visible = Windows.Visibility.Visible
                .SonderzeichenVerbieten = True
                .ErrorMSGPasswortNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.")
                .BlockChars = "[';§\$\^°µ~\|#€]"
            End With
            Me.IUContainer.Resolve(Of Special.WindowController)().ShowDialog(WorkViewModel, Nothing)
            If WorkViewModel.GetDialogResult = PrivateTypes.Enum.WindowResults.Apply Then
                'Passwort ändern
                Try
                    ' The database file is changed first, with the new password and then the old
                    ' one. The in-memory password, its AES form and the XML setting are updated
                    ' only if that call does not throw.
                    Me.IUContainer.Resolve(Of Datenbank.General.Datenbank)().ChangeDBPassword(Me.Datenbank.Pfad, WorkViewModel.Passwort, Me.Datenbank.Passwort)
                    Me.Datenbank.Passwort = WorkViewModel.Passwort
                    ' The new password is encrypted with MasterPW before it is stored.
                    Me.Datenbank.AESPasswortString = Me.IUContainer.Resolve(Of Global.Contracts.AES.IAES)().ConvertStringToAES(WorkViewModel.Passwort, Me.Datenbank.MasterPW)
                    ' Persists the encrypted password under the Key value of the Datenbank
                    ' settings node.
                    Me.IUContainer.Resolve(Of Global.Contracts.Xml.IXml)().XML_Wert_Speichern(My.Settings.XMLPath, "Finanzmanager/Einstellungen/Datenbank", "Key", Repository.Datenbank.AESPasswortString)
                Catch ex As Exception
                    MsgBox(lng.GetValue("ManageDatabaseGeneral", "ChangePWError", "Beim Ändern des Datenbankpasswortes ist ein Fehler aufgetreten.") & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
                    Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class[ViewModelManageDatabaseGeneral] Function[ChangePassword]", ex))
                Finally
                    ' Runs whether or not the change succeeded, so the status always reflects the
                    ' file's actual protection.
                    SetPSM()
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class[ViewModelManageDatabaseGeneral] Function[ChangePassword]", ex))
        Finally
            ' Also runs on the early Exit Sub paths, because leaving a Try block goes through
            ' Finally.
            Me.CanChangePW = True
        End Try
    End Sub
#End Region

End Class
End Namespace
