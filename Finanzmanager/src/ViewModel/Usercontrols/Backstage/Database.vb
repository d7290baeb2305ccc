' Backstage view model for the open database and its automatic backups. Most backup properties
' wrap the shared ProgramSetting object: each setter updates it, writes the value to the XML
' settings under Finanzmanager/Settings/Backup and raises PropertyChanged. The database properties
' read DatabaseInfo or ask the database controller. The constructor builds the commands and then
' subscribes to change events from ProgramSetting and DatabaseInfo, relaying them as this object's
' own property changes so bindings refresh. Every button command goes through CommandFired, which
' dispatches on the command key and hands the real work to DatabaseFile or the controller
' Database, both resolved from IUContainer. A restore takes two steps: a file chosen in a dialog
' or clicked in the backup list sets RestoreFilePath, which enables BtnRestoreBackup.
Imports Fluent
Imports Visifire.Charts
Imports Finanzmanager.Communication
Imports IxdeBex.FMString
Imports IxdeBex.StringTools
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Classes
Imports Finanzmanager.Controller
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.ViewModel.Window
Imports AttachedCommandBehavior

Namespace Finanzmanager.ViewModel.Usercontrols.Backstage
Public Class Database
    Inherits WorkspaceBase

    ''' <summary>
    ''' Commands are built before the handlers are attached, so the command set exists before any
    ''' relayed change can reach the view.
    ''' </summary>
    Sub New(Name As String)
        MyBase.New(Name)
        CreateCommands()
        ' ProgramSetting and DatabaseInfo live outside this instance, so changes made elsewhere
        ' only reach this view's bindings through these subscriptions.
        AddHandler ProgramSetting.PropertyChanged, AddressOf ProgramSettings_Changed
        AddHandler DatabaseInfo.PropertyChanged, AddressOf DatabaseInfo_Changed
    End Sub


#Region "Properties"
    ''' <summary>
    ''' The setter keeps three things in step: the in-memory setting, the persisted XML value and
    ''' the binding notification. The Backupfiles list is refreshed separately, when
    ''' ProgramSettings_Changed sees a BackupPath change.
    ''' </summary>
    Public Property BackupPath As String
        Get
            Return ProgramSetting.BackupPath
        End Get
        Set(value As String)
            ProgramSetting.BackupPath = value
            WriteValueToXml("Finanzmanager/Settings/Backup/Backuppath", "Value", value)
            OnPropertyChanged("BackupPath")
        End Set
    End Property
    ''' <summary>
    ''' A new list is built on every read: the values 1 to 7, then 14, 21 and 28, which makes ten
    ''' choices for the backup interval.
    ''' </summary>
    Public ReadOnly Property AvailableIntervall As List(Of Integer)
        Get
            Dim lst As New List(Of Integer)
            lst.Add(1)
            lst.Add(2)
            lst.Add(3)
            lst.Add(4)
            lst.Add(5)
            lst.Add(6)
            lst.Add(7)
            lst.Add(14)
            lst.Add(21)
            lst.Add(28)

            Return lst
        End Get
    End Property
    ''' <summary>
    ''' The value is stored in the XML as its ToString text, for example 3 becomes "3".
    ''' </summary>
    Public Property Backupintervall As Integer
        Get
            Return ProgramSetting.Backupintervall
        End Get
        Set(value As Integer)
            ProgramSetting.Backupintervall = value
            WriteValueToXml("Finanzmanager/Settings/Backup/BackupIntervall", "Value", value.ToString)
            OnPropertyChanged("Backupintervall")
        End Set
    End Property
    Public Property BackupByClose As Boolean
        Get
            Return ProgramSetting.BackupByClose
        End Get
        Set(value As Boolean)
            ProgramSetting.BackupByClose = value
            WriteValueToXml("Finanzmanager/Settings/Backup/BackupByClose", "Value", value.ToString)
            OnPropertyChanged("BackupByClose")
        End Set
    End Property
    ''' <summary>
    ''' This setter places no lower limit on the value. The minimum of 1 is kept only by the
    ''' BtnCounterDown branch of CommandFired.
    ''' </summary>
    Public Property BackupMaxCounter As Integer
        Get
            Return ProgramSetting.BackupMaxCounter
        End Get
        Set(value As Integer)
            ProgramSetting.BackupMaxCounter = value
            WriteValueToXml("Finanzmanager/Settings/Backup/BackupCounterMax", "Value", CStr(value))
            OnPropertyChanged("BackupMaxCounter")
        End Set
    End Property
    Public Property BackupCompress As Boolean
        Get
            Return ProgramSetting.BackupCompress
        End Get
        Set(value As Boolean)
            ProgramSetting.BackupCompress = value
            WriteValueToXml("Finanzmanager/Settings/Backup/BackupCompress", "Value", value.ToString)
            OnPropertyChanged("BackupCompress")
        End Set
    End Property
    ''' <summary>
    ''' A DatabaseFile is resolved on each read and asked for the current backup files, so the list
    ''' shows what is on disk at that moment. Raising "Backupfiles" after a backup is created or the
    ''' path changes makes bindings read it again. The MouseLeftButtonUp command also reads it to
    ''' decide whether it can run.
    ''' </summary>
    Public ReadOnly Property Backupfiles As List(Of IO.FileInfo)
        Get
            Dim dfc = IUContainer.Resolve(Of DatabaseFile)()
            Return dfc.GetAllBackupFiles
        End Get
    End Property
    ''' <summary>
    ''' Holds the file chosen for restore. It is empty by default, so BtnRestoreBackup cannot
    ''' execute until a file has been picked.
    ''' </summary>
    Private _RestoreFilePath As String = String.Empty
    Public Property RestoreFilePath As String
        Get
            Return _RestoreFilePath
        End Get
        Set(value As String)
            _RestoreFilePath = value
            OnPropertyChanged("RestoreFilePath")
        End Set
    End Property


    ''' <summary>
    ''' Returns an empty string until DatabaseInfo has loaded its DatabaseInfos, which keeps the
    ''' binding from failing before a database is open.
    ''' </summary>
    Public ReadOnly Property DatabaseVersion As String
        Get
            If Not IsNothing(DatabaseInfo.DatabaseInfos) Then
                Return DatabaseInfo.DatabaseInfos.Version.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property DatabaseSize As String
        Get
            Return DatabaseInfo.Size
        End Get
    End Property
    ''' <summary>
    ''' Meldung ob die DB passwortgeschützt ist
    ''' </summary>
    Public ReadOnly Property ProtectedMessage As String
        Get
            If IsProtected Then
                Return lng.GetValue("Database", "DatabaseProteced", "Datenbank ist passwortgeschützt!")
            Else
                Return lng.GetValue("Database", "DatabaseNotProtected", "Datenbank nicht passwortgeschützt!")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Ist die Datenbank Passwortgeschützt
    ''' </summary>
    Public ReadOnly Property IsProtected As Boolean
        Get
            ' Asks the controller about the file at DatabaseInfo.FullPath on every read, with no
            ' caching. ProtectedMessage and ChangePassword both go through this check.
            Dim db = IUContainer.Resolve(Of Finanzmanager.Controller.Database.General.Database)()
            Return db.HasDatabasePassword(DatabaseInfo.FullPath)
        End Get
    End Property
#End Region ' Properties

#Region "EventHandler"
    ''' <summary>
    ''' The setting's property name is forwarded unchanged, which relies on the names in
    ''' ProgramSetting matching this class's properties, such as BackupPath. A BackupPath change
    ''' also refreshes Backupfiles, because the list depends on the path; the comparison ignores
    ''' case.
    ''' </summary>
    Private Sub ProgramSettings_Changed(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(e.PropertyName)
        If e.PropertyName.ToLower.Equals(LCase("BackupPath")) Then OnPropertyChanged("Backupfiles")
    End Sub
    ''' <summary>
    ''' A new DatabaseInfos only changes the version. A new FullPath means a different file, so its
    ''' size and password state are re-read.
    ''' </summary>
    Private Sub DatabaseInfo_Changed(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "DatabaseInfos" Then OnPropertyChanged("DatabaseVersion")
        If e.PropertyName = "FullPath" Then
            OnPropertyChanged("DatabaseSize")
            OnPropertyChanged("ProtectedMessage")
            OnPropertyChanged("IsProtected")
        End If
    End Sub
#End Region ' EventHandler
    
#Region "Methods"
    ''' <summary>
    ''' Both collections are cleared first so the keys added below start from an empty set. Each
    ''' RelayCommand calls CommandFired, and the key string is what CommandFired matches on. Labels
    ''' come from lng with a German fallback, and some entries use the key itself as the label.
    ''' </summary>
    Private Sub CreateCommands()
        Me.Commands.Clear()
        AttachedCommands.Clear()

        Me.Commands.Add("BtnCreateNewDatabase", New Command("BtnCreateNewDatabase",
                                                             lng.GetValue("Database", "BtnCreateNewDatabase", "Datenbank anlegen"),
                                                             New RelayCommand(AddressOf CommandFired, Nothing, False)))
        Me.Commands.Add("BtnOpenDatabase", New Command("BtnOpenDatabase",
                                                             lng.GetValue("Database", "BtnOpenDatabase", "Datenbank öffnen"),
                                                             New RelayCommand(AddressOf CommandFired, Nothing, False)))
        Me.Commands.Add("BtnChangeBackupPath", New Command("BtnChangeBackupPath",
                                                           "BtnChangeBackupPath",
                                                           New RelayCommand(AddressOf CommandFired, Nothing, False)))
        ' Commands for the Backupadd-in
        Me.Commands.Add("BtnCounterUP", New Command("BtnCounterUP",
                                                    "BtnCounterUP",
                                                    New RelayCommand(AddressOf CommandFired, Nothing, False)))
        Me.Commands.Add("BtnCounterDown", New Command("BtnCounterDown",
                                                      "BtnCounterDown",
                                                      New RelayCommand(AddressOf CommandFired, Nothing, False)))
        ' A backup can only be created once a non-blank BackupPath is set.
        Me.Commands.Add("BtnCreateBackup", New Command("BtnCreateBackup",
                                                       lng.GetValue("Database", "BtnCreateBackup", "Backup sofort erstellen"),
                                                       New RelayCommand(AddressOf CommandFired, Function() Not String.IsNullOrWhiteSpace(BackupPath), False)))
        Me.Commands.Add("BtnResetSettings", New Command("BtnResetSettings",
                                                        lng.GetValue("Database", "BtnResetSettings", "Einstellungen zurücksetzen"),
                                                        New RelayCommand(AddressOf CommandFired, Nothing, False)))
        ' A restore is enabled only after RestoreFilePath has been filled by the open dialog or by
        ' a click in the list.
        Me.Commands.Add("BtnRestoreBackup", New Command("BtnRestoreBackup",
                                                        lng.GetValue("Database", "BtnRestoreBackup", "Backup wiederherstellen"),
                                                        New RelayCommand(AddressOf CommandFired, Function() Not String.IsNullOrEmpty(RestoreFilePath), False)))
        Me.Commands.Add("BtnOpenBackup", New Command("BtnOpenBackup",
                                                     "BtnOpenBackup",
                                                     New RelayCommand(AddressOf CommandFired, Nothing, False)))

        ' This attached command does not go through CommandFired. It can run only while at least
        ' one backup file exists.
        Me.AttachedCommands.Add("MouseLeftButtonUp", New SimpleCommand With {.ExecuteDelegate = AddressOf MouseLeftButtonUp, .CanExecuteDelegate = Function() Backupfiles.Count > 0})
        ' Changing the password and compressing both need an open database path.
        Me.Commands.Add("BtnChangePW", New Command("BtnChangePW",
                                                   lng.GetValue("Global", "BtnChangePW", "Ändern"),
                                                   New RelayCommand(AddressOf CommandFired, Function() Not String.IsNullOrEmpty(DatabaseInfo.FullPath), False)))
        Me.Commands.Add("BtnCompressDatabase", New Command("BtnCompressDatabase",
                                                           lng.GetValue("Database", "BtnCompressDatabase", "Komprimieren"),
                                                           New RelayCommand(AddressOf CommandFired, Function() Not String.IsNullOrEmpty(DatabaseInfo.FullPath), False)))
    End Sub

    ''' <summary>
    ''' A null sender is ignored. Otherwise the sender's text is compared with the keys registered
    ''' in CreateCommands, and an unknown key matches no branch and does nothing.
    ''' </summary>
    Private Sub CommandFired(ByVal sender As Object)
        If IsNothing(sender) Then Exit Sub

        Select Case sender.ToString
            Case "BtnCreateNewDatabase" 'Neue Datenbank anlegen
                IUContainer.Resolve(Of DatabaseFile)().CreateDatabase()

            Case "BtnOpenDatabase" 'vorhandene Datenbank öffnen
                IUContainer.Resolve(Of DatabaseFile)().OpenDatabase()

            ' The counter is clamped at 1: a value of 3 becomes 2, while 1 or less becomes 1. Each
            ' assignment goes through the property setter, so every click is written to the XML.
            Case "BtnCounterDown" 'Counter für die Rotation der Backupdateien wird verkleinert
                If BackupMaxCounter <= 1 Then
                    BackupMaxCounter = 1
                Else
                    BackupMaxCounter -= 1
                End If

            ' This branch sets no upper limit; each click adds one and persists it.
            Case "BtnCounterUP" 'Counter für die Rotation der Backupdateien wird vergrößert
                BackupMaxCounter += 1

            ' After a Yes, the backup settings go back to an empty path, no backup on close,
            ' counter 5 and interval 3, each persisted by its setter. BackupCompress is left as it
            ' is. The backup name is written directly because this class has no property that
            ' wraps it.
            Case "BtnResetSettings" 'Einstellungen für die automatischen Backups zurücksetzen
                If MsgBox(lng.GetValue("Database", "ResetSettings", "Möchten Sie wirklich Ihre Einstellungen zurücksetzen?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    BackupPath = String.Empty
                    BackupByClose = False
                    BackupMaxCounter = 5
                    Backupintervall = 3
                    ProgramSetting.Backupname = String.Empty
                    WriteValueToXml("Finanzmanager/Settings/Backup/BackupName", "Value", String.Empty)
                End If

            Case "BtnCreateBackup"
                ' The resolved DatabaseFile is disposed when the Using ends. Only a True result
                ' shows the message and refreshes the file list; False shows nothing here.
                Using dfc = IUContainer.Resolve(Of DatabaseFile)()
                    If dfc.CreateBackup(True) Then
                        MsgBox(lng.GetValue("Database", "BackupCreated", "Backup erstellt"), MsgBoxStyle.Information)
                        OnPropertyChanged("Backupfiles")
                    End If
                End Using

            ' A save dialog chooses the folder and the file name in one step. The start folder
            ' falls back to C:\ when the stored path is blank or no longer exists, and the name
            ' defaults to "Backup".
            Case "BtnChangeBackupPath" ' Backup-Pfad festlegen

                Dim dlg As New Microsoft.Win32.SaveFileDialog
                With dlg
                    .InitialDirectory = If(String.IsNullOrWhiteSpace(BackupPath) OrElse Not IO.Directory.Exists(BackupPath), "C:\", BackupPath)
                    .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
                    .FileName = If(String.IsNullOrWhiteSpace(ProgramSetting.Backupname), "Backup", ProgramSetting.Backupname)
                End With
                If dlg.ShowDialog Then
                    ' SafeFileName is the name without its folder, kept as the backup name. The
                    ' folder comes from the full FileName and always ends with a backslash:
                    ' "D:\Backups" becomes "D:\Backups\", while a root such as "D:\" is kept as it
                    ' is.
                    ProgramSetting.Backupname = dlg.SafeFileName
                    WriteValueToXml("Finanzmanager/Settings/Backup/BackupName", "Value", dlg.SafeFileName)

                    Dim fi As New IO.FileInfo(dlg.FileName)
                    Dim pfad As String = fi.Directory.ToString

                    BackupPath = If(pfad.EndsWith("\"), pfad, pfad & "\")
                End If

            ' FilterIndex counts from 1, so when compression is on the second, .gz filter is
            ' preselected, and otherwise the plain .mdb filter.
            Case "BtnOpenBackup"
                Dim openDialog = New Microsoft.Win32.OpenFileDialog
                With openDialog
                    .InitialDirectory = If(String.IsNullOrWhiteSpace(BackupPath) OrElse Not IO.Directory.Exists(BackupPath), "C:\", BackupPath)
                    .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb | " & lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb.gz)|*.gz"
                    .FilterIndex = If(BackupCompress, 2, 1)
                End With
                If openDialog.ShowDialog Then
                    ' Choosing a file only stores the path; the restore itself runs from
                    ' BtnRestoreBackup.
                    RestoreFilePath = openDialog.FileName
                End If

            ' The path is checked again at run time, and a file that no longer exists is reported
            ' before any restore starts.
            Case "BtnRestoreBackup"
                If String.IsNullOrWhiteSpace(RestoreFilePath) Then Exit Sub

                Dim fi = New IO.FileInfo(RestoreFilePath)

                If IsNothing(fi) OrElse Not fi.Exists Then
                    MsgBox(lng.GetValue("Database", "BackupNotFoundError", "Backup nicht gefunden! Bitte den Pfad kontrollieren."), MsgBoxStyle.Exclamation)
                    Exit Sub
                End If

                Try
                    Using dfc = IUContainer.Resolve(Of DatabaseFile)()
                        ' On success the application restarts. A False result or an exception only
                        ' shows a message, and the exception's text is appended.
                        If dfc.RestoreBackup(RestoreFilePath) Then
                            MsgBox(lng.GetValue("Database", "BackupRestored", "Backup wurde erfolgreich wiederherstellt. Anwendung wird neugestartet."), MsgBoxStyle.Information)
                            Functions.Common.RestartApplication()
                        Else
                            MsgBox(lng.GetValue("Database", "BackupRestoreFailed", "Backup konnte nicht wiederhergestellt werden."), MsgBoxStyle.Exclamation)
                        End If
                    End Using
                Catch ex As Exception
                    MsgBox(lng.GetValue("Database", "BackupRestoreFailed", "Backup konnte nicht wiederhergestellt werden.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                End Try

            Case "BtnCompressDatabase"
                ' Any exception from compressing is shown to the user and also passed to the
                ' global exception handler.
                Try
                    ' nun die Komprimierung starten
                    Dim dc As Finanzmanager.Controller.Database.General.Database = IUContainer.Resolve(Of Finanzmanager.Controller.Database.General.Database)()
                    ' The database is compressed in place using its current password.
                    ' DatabaseSize is raised afterwards to show the new size.
                    Call dc.CompressDatabase(DatabaseInfo.FullPath, DatabaseInfo.Password)
                    ' anschließend Größe neu berechnen
                    OnPropertyChanged("DatabaseSize")

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    Application.GlobalExceptionHandler(Functions.Common.CreateNewException("Class[ViewModelManageDatabaseGeneral] Function[CommandFired]", ex))
                End Try

            Case "BtnChangePW"
                ChangePassword()
        End Select
    End Sub

    ''' <summary>
    ''' Expects the FileInfo of the clicked backup entry. Any other parameter type is ignored.
    ''' </summary>
    Private Sub MouseLeftButtonUp(ByVal sender As Object)
        If IsNothing(sender) Then Exit Sub

        If TypeOf sender Is IO.FileInfo Then RestoreFilePath = CType(sender, IO.FileInfo).FullName
    End Sub

    ''' <summary>
    ''' Runs in two stages. If the database is protected, the current password is first asked for in
    ''' a single-field dialog, and cancelling or a mismatch with DatabaseInfo.Password ends the
    ''' method with nothing changed. A second dialog, with a repeat field, then asks for the new
    ''' password, which may be left empty.
    ''' </summary>
    Private Sub ChangePassword()
        Try
            If IsProtected Then
                Using ow = IUContainer.Resolve(Of PasswordBox)(New ParameterOverride("Name", lng.GetValue("Database", "EnterPWTitle", "Datenbankpasswort")))
                    With ow
                        .Message = lng.GetValue("Database", "EnterPW", "Bitte geben Sie das Kennwort für die Datenbank ein.")
                        .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                        .PasswordBox2Visible = System.Windows.Visibility.Collapsed
                        .DisallowSpecialChars = True
                        .BlockChars = "[';§\$\^°µ~\|#€]"
                    End With

                    ' The result is read from the dialog object once ShowDialog returns.
                    IUContainer.Resolve(Of Helper.View.WindowController)().ShowDialog(ow, Nothing)

                    If ow.GetDialogResult = Enums.WindowResults.Apply Then
                        ' The check is made against the password held in DatabaseInfo, not against
                        ' the file.
                        If Not DatabaseInfo.Password = ow.Password Then
                            MsgBox(lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt."), MsgBoxStyle.Exclamation)
                            Exit Sub
                        End If
                    Else : Exit Sub
                    End If
                End Using
            End If

            Using ow = IUContainer.Resolve(Of PasswordBox)(New ParameterOverride("Name", lng.GetValue("Database", "EnterPWTitle", "Datenbankpasswort")))
                With ow
                    .Message = lng.GetValue("Database", "EnterNewPW", "Geben Sie nun das neue Kennwort für die Datenbank ein." & vbCrLf & "Falls Sie kein Passwort einrichten wollen, so lassen Sie bitte das Eingabefeld leer.")
                    .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                    .LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:")
                    .PasswordBox2Visible = System.Windows.Visibility.Visible
                    .DisallowSpecialChars = True
                    .ErrorMSGPasswordNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.")
                    .BlockChars = "[';§\$\^°µ~\|#€]"
                End With

                IUContainer.Resolve(Of Helper.View.WindowController)().ShowDialog(ow, Nothing)

                ' The controller gets the path, the new password and the old one.
                ' DatabaseInfo.Password is replaced only after ChangeDBPassword returns, so if it
                ' throws, the old password is still held. The new password is stored encrypted
                ' with MasterPW under the Key attribute of Finanzmanager/Settings/Database.
                If ow.GetDialogResult = Enums.WindowResults.Apply Then
                    Try
                        Dim db = IUContainer.Resolve(Of Finanzmanager.Controller.Database.General.Database)()
                        db.ChangeDBPassword(DatabaseInfo.FullPath, ow.Password, DatabaseInfo.Password)
                        DatabaseInfo.Password = ow.Password
                        DatabaseInfo.AESPasswortString = IUContainer.Resolve(Of Contracts.AES.IAES)().ConvertStringToAES(ow.Password, DatabaseInfo.MasterPW)
                        WriteValueToXml("Finanzmanager/Settings/Database", "Key", DatabaseInfo.AESPasswortString)
                    Catch ex As Exception
                        MsgBox(lng.GetValue("Database", "ChangePWError", "Beim Ändern des Datenbankpasswortes ist ein Fehler aufgetreten.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                        Application.GlobalExceptionHandler(Functions.Common.CreateNewException("Class[Database] Function[ChangePassword]", ex))
                    Finally
                        ' Runs whether or not the change succeeded, so the protection display
                        ' always reflects the file's current state.
                        Me.OnPropertyChanged("ProtectedMessage")
                        Me.OnPropertyChanged("IsProtected")
                    End Try
                End If
            End Using
        Catch ex As Exception
            ' The outer handler catches errors from building or showing the dialogs. Errors from
            ' the change itself are handled by the inner Try.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(Functions.Common.CreateNewException("Class[Database] Function[ChangePassword]", ex))
        End Try
    End Sub

#End Region ' Methods

#Region "Interfaces-implementation"
    ''' <summary>
    ''' Nothing needs refreshing on a switch, because the properties read their sources every time.
    ''' </summary>
    Public Overrides Sub isSwitchToView()
        'Nothing to do
    End Sub
#End Region ' Interfaces-implementation
End Class
End Namespace
