' Options window view model. Each public property reads its value from Repository.Settings. On
' set, it writes the value back to that object and to the XML settings file through WriteXMLValue,
' and raises change notifications where dependent bindings must refresh. CreateCommands builds the
' commands with localized captions, and all of them route through CommandFired, which dispatches
' on the tag string. Changing the language reloads the language data, rebuilds the commands,
' replaces the main window's data context and rereads the database content, in that order. Colour
' changes are pushed onto the current month's records through ChangeColor.
Imports Finanzmanager.Funktionen.ConvertHTMLColor
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.ViewModel.Base
Imports Microsoft.Practices.Unity
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports Finanzmanager.Funktionen

Namespace Finanzmanager.ViewModel.Window
Public Class Options
    Inherits Base.ViewModelBase

#Region "Constructors"

    ''' <summary>
    ''' Commands are built once here; the Language setter rebuilds them later when their captions
    ''' must change.
    ''' </summary>
    Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
        MyBase.New(Container, Name)
        CreateCommands()
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Every property below reads and writes through this object, so any code reading
    ''' Repository.Settings sees the changes at once.
    ''' </summary>
    Private ReadOnly Property Settings As Settings
        Get
            Return Repository.Settings
        End Get
    End Property

    ''' <summary>
    ''' Fixed choices for the language selector; the chosen string is stored unchanged in
    ''' Settings.Sprache and in the XML file.
    ''' </summary>
    Public ReadOnly Property AvLanguages As List(Of String)
        Get
            Return New List(Of String) From {"Deutsch", "English"}
        End Get
    End Property

    Public Property Language As String
        Get
            Return Settings.Sprache
        End Get
        Set(ByVal value As String)
            Settings.Sprache = value
            WriteXMLValue("Finanzmanager/Einstellungen/Sprache", "Value", value)

            ' If the language file fails to load, only a message is shown, and the remaining steps
            ' still run with whatever data lng then holds.
            LoadLanguage()
            OnPropertyChanged("lng")
            OnPropertyChanged("lngDict")
            Title = lng.GetValue("MainWindow", "MnuOptionsTitle", "Einstellungen")

            OnPropertyChanged("LanguageFlag")
            ' CreateCommands clears the collection first, so adding the same keys again does not
            ' duplicate them; the new captions come from the freshly loaded language.
            CreateCommands()
            OnPropertyChanged("Commands")

            'reload Mainwindow
            Application.Current.MainWindow.DataContext = IUContainer.Resolve(Of MainWindow)(New ParameterOverride("Name", My.Application.Info.ProductName))
            'reload DBData
            IUContainer.Resolve(Of Data.Reader.ContentReader).ReadAll()
        End Set
    End Property

    ''' <summary>
    ''' Only the exact string "Deutsch" gives the German flag; any other value, including an empty
    ''' setting, gives the US flag.
    ''' </summary>
    Public ReadOnly Property LanguageFlag As String
        Get
            Dim Path = "/Finanzmanager;component/Resources/Icons/Options/"
            If Language <> "Deutsch" Then
                Return Path & "us.png"
            End If
            Return Path & "de.png"
        End Get
    End Property

    ''' <summary>
    ''' The getter builds a new brush from the stored colour's string form via FromHTML, so each
    ''' read returns a fresh brush instance.
    ''' </summary>
    Public Property EinnahmenColor As SolidColorBrush
        Get
            Return New SolidColorBrush(FromHTML(Settings.EinnahmenFarbe.ToString))
        End Get
        Set(ByVal value As SolidColorBrush)
            ' The setting is updated before ChangeColor, because ChangeColor reads
            ' Repository.Settings to recolour the records; the XML keeps the brush's ToString
            ' text.
            Settings.EinnahmenFarbe = value
            ChangeColor()
            WriteXMLValue("Finanzmanager/Einstellungen/ListviewEinAus", "Einnahmen", value.ToString)
        End Set
    End Property

    Public Property AusgabenColor As SolidColorBrush
        Get
            Return New SolidColorBrush(FromHTML(Settings.AusgabenFarbe.ToString))
        End Get
        Set(ByVal value As SolidColorBrush)
            Settings.AusgabenFarbe = value
            ChangeColor()
            WriteXMLValue("Finanzmanager/Einstellungen/ListviewEinAus", "Ausgaben", value.ToString)
        End Set
    End Property

    Public Property AnimateCharts As Boolean
        Get
            Return Settings.AnimateCharts
        End Get
        Set(ByVal value As Boolean)
            Settings.AnimateCharts = value
            ' Persisted as the Boolean.ToString text, True or False.
            WriteXMLValue("Finanzmanager/Einstellungen/Animation", "IsEnabled", value.ToString)
        End Set
    End Property

    Public Property BackupPath As String
        Get
            Return Settings.Backuppfad
        End Get
        Set(ByVal value As String)
            Settings.Backuppfad = value
            WriteXMLValue("Finanzmanager/Einstellungen/Backup/Backuppath", "Value", value)
            ' The setter raises its own notification because ChangeBackupPath and the reset
            ' command assign it from code, and the view must show the new path.
            OnPropertyChanged("BackupPath")
        End Set
    End Property

    ''' <summary>
    ''' Day choices offered for the backup interval; the setter itself does not reject values
    ''' outside this list.
    ''' </summary>
    Public ReadOnly Property AvailableIntervall As List(Of Integer)
        Get
            Return New List(Of Integer) From {1, 2, 3, 4, 5, 6, 7, 14, 21, 28}
        End Get
    End Property

    Public Property BackupIntverall As Integer
        Get
            Return Settings.Backupintervall
        End Get
        Set(ByVal value As Integer)
            Settings.Backupintervall = value
            WriteXMLValue("Finanzmanager/Einstellungen/Backup/BackupIntervall", "Value", value.ToString)
            ' The notification string must match the property name exactly as spelled,
            ' BackupIntverall.
            OnPropertyChanged("BackupIntverall")
        End Set
    End Property

    Public Property BackupByClose As Boolean
        Get
            Return Settings.BackupByClose
        End Get
        Set(ByVal value As Boolean)
            Settings.BackupByClose = value
            WriteXMLValue("Finanzmanager/Einstellungen/Backup/BackupByClose", "Value", value.ToString)
            ' IntervallEnabled is derived from this value, so it is notified too; the interval
            ' control is then enabled only while backup on close is off.
            OnPropertyChanged("IntervallEnabled")
            OnPropertyChanged("BackupByClose")
        End Set
    End Property

    Public ReadOnly Property IntervallEnabled As Boolean
        Get
            Return Not BackupByClose
        End Get
    End Property

    ''' <summary>
    ''' Maps to BackupMaxCounter; the counter commands step it by one, with a floor of 1 and no
    ''' upper limit.
    ''' </summary>
    Public Property BackupCounter As Integer
        Get
            Return Settings.BackupMaxCounter
        End Get
        Set(ByVal value As Integer)
            Settings.BackupMaxCounter = value
            WriteXMLValue("Finanzmanager/Einstellungen/Backup/BackupCounterMax", "Value", value)
            OnPropertyChanged("BackupCounter")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Every command wraps the same delegate into CommandFired, so the tag passed at execution
    ''' selects the branch; commands without a localized caption use their key as the caption text.
    ''' </summary>
    Private Sub CreateCommands()
        _Commands.Clear()
        Dim ComamndFired As Action(Of Object) = Sub(CommandTag) CommandFired(CommandTag)

        _Commands.Add("CmdClose", New Command("CmdClose", lng.GetValue("Global", "CmdClose", "Beenden"), New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdBackupPath", New Command("CmdBackupPath", "CmdBackupPath", New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdCounterUP", New Command("CmdCounterUP", "CmdCounterUP", New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdCounterDown", New Command("CmdCounterDown", "CmdCounterDown", New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdCreateBackup", New Command("CmdCreateBackup", lng.GetValue("Options", "CmdCreateBackup", "Backup sofort erstellen"), New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdResetSettings", New Command("CmdResetSettings", lng.GetValue("Options", "CmdResetSettings", "Einstellungen zurücksetzen"), New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdRestoreBackup", New Command("CmdRestoreBackup", lng.GetValue("Options", "CmdRestoreBackup", "Backup wiederherstellen"), New Special.RelayCommand(ComamndFired)))
    End Sub

    Private Sub CommandFired(ByVal CommandTag As Object)
        ' A null tag does nothing.
        If IsNothing(CommandTag) Then Return
        Select Case CommandTag
            Case "CmdClose"
                CloseView = True
            Case "CmdBackupPath"
                ChangeBackupPath()
            Case "CmdCounterDown"
                ' The decrement stops at 1: for example, 3 becomes 2, but 1, or anything lower, is
                ' set to 1; assigning through the property also persists the value.
                If BackupCounter <= 1 Then
                    BackupCounter = 1
                Else
                    BackupCounter -= 1
                End If
            Case "CmdCounterUP"
                BackupCounter += 1
            Case "CmdCreateBackup"
                ' Einstellungen is resolved for this single use and disposed by Using; the
                ' confirmation appears only when BackupErstellen reports success.
                Using bu = IUContainer.Resolve(Of Einstellungen)()
                    If bu.BackupErstellen Then
                        MsgBox(lng.GetValue("Options", "BackupCreated", "Backup erstellt"), _
                               MsgBoxStyle.Information)
                    End If
                End Using
            Case "CmdResetSettings"
                If MsgBox(lng.GetValue("Options", "ResetSettings", "Möchten Sie wirklich Ihre Einstellungen zurücksetzen?"), _
                          MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                    ' The reset assigns through the properties, so each default is written to XML
                    ' and bindings refresh: empty path, no backup on close, 5 copies, a 3-day
                    ' interval; the backup name is cleared directly in the XML file.
                    BackupPath = String.Empty
                    BackupByClose = False
                    BackupCounter = 5
                    BackupIntverall = 3
                    WriteXMLValue("Finanzmanager/Einstellungen/Backup/BackupName", "Value", String.Empty)
                End If
            Case "CmdRestoreBackup"
                RestoreBackup()
        End Select
    End Sub

    Private Sub ChangeBackupPath()
        ' The dialog starts in the current backup folder, or C:\ when none is set, and proposes
        ' the stored backup name or "Backup".
        Dim SFD As New Microsoft.Win32.SaveFileDialog With _
            {
                .InitialDirectory = If(String.IsNullOrWhiteSpace(BackupPath), "C:\", BackupPath), _
                .Filter = String.Concat(lng.GetValue("Global", "Database", "Datenbank"), " (*.mdb)|*.mdb"), _
                .FileName = If(String.IsNullOrWhiteSpace(Settings.Backupname), "Backup", Settings.Backupname)
            }

        ' Only the file-name part becomes the backup name, and the folder becomes BackupPath with
        ' a trailing backslash; for example, D:\Backups\data.mdb stores data.mdb and D:\Backups\,
        ' while a drive root such as D:\ already ends with one and is kept as is.
        If SFD.ShowDialog = True Then
            Settings.Backupname = SFD.SafeFileName
            WriteXMLValue("Finanzmanager/Einstellungen/Backup/BackupName", "Value", SFD.SafeFileName)
            Dim FI As New IO.FileInfo(SFD.FileName)
            Dim DirectoryName = FI.Directory.ToString
            BackupPath = If(DirectoryName.EndsWith("\"), DirectoryName, DirectoryName & "\")
        End If
    End Sub

    Private Sub RestoreBackup()
        ' The proposed file joins Settings.BackupCounter and the backup name with an underscore;
        ' for example, 2 and data.mdb give 2_data.mdb.
        Dim OFD As New Microsoft.Win32.OpenFileDialog With _
            {.InitialDirectory = BackupPath, _
             .FileName = String.Concat(Settings.BackupCounter, "_", Settings.Backupname), _
             .Filter = String.Concat(lng.GetValue("Global", "Database", "Datenbank"), " (*.mdb)|*.mdb")}

        ' Because AndAlso is used, the data-loss warning appears only after a confirmed dialog,
        ' and the database is overwritten only on Yes.
        If OFD.ShowDialog = True AndAlso _
            MsgBox(lng.GetValue("Options", "BackupOverideMessage", "Alle Änderungen seitdem letzten Backup gehen verloren. Sind Sie sicher dass Sie fortfahren wollen?"), _
                   MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If IO.File.Exists(OFD.FileName) Then
                Try
                    ' The copy overwrites the database file at Datenbank.Pfad, and the restart
                    ' makes the application open the restored data; any exception is shown and
                    ' passed to the global handler, and the application keeps running.
                    IO.File.Copy(OFD.FileName, Datenbank.Pfad, True)
                    MsgBox(lng.GetValue("Options", "BackupRestored", "Backup wurde erfolgreich wiederherstellt. Anwendung wird neugestartet."), _
                           MsgBoxStyle.Information)
                    Allgemeines.RestartApplication()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    Application.GlobalExceptionHandler(Allgemeines.CreateNewException("Function[RestoreBackup]", ex))
                End Try

            Else
                MsgBox(lng.GetValue("Options", "BackupNotFoundError", "Backup nicht gefunden! Bitte den Pfad kontrollieren."), MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False and shows a bilingual message when the language file cannot be loaded; the
    ''' Language setter ignores this result.
    ''' </summary>
    Private Function LoadLanguage() As Boolean
        Dim rlf = IUContainer.Resolve(Of Data.Reader.ReadLanguageFile)
        If Not rlf.LoadLanguage(Allgemeines.GetLanguageFile, Allgemeines.GetLanguage(IUContainer)) Then
            MsgBox(String.Concat("Fehler beim Laden der Sprachdatei.", vbNewLine, "Error while loading language file."), MsgBoxStyle.Exclamation)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' All settings writes go to the XML file at My.Settings.XMLPath, addressed by node path and
    ''' attribute key; every caller in this class ignores the Boolean result.
    ''' </summary>
    Private Function WriteXMLValue(ByVal XmlPath As String, ByVal XmlKey As String, ByVal XmlValue As String) As Boolean
        Dim ixml = IUContainer.Resolve(Of Global.Contracts.Xml.IXml)()
        Return ixml.XML_Wert_Speichern(My.Settings.XMLPath, XmlPath, XmlKey, XmlValue)
    End Function

    ''' <summary>
    ''' Records with Art "Ausgabe" get the expense colour and label, and all others get the income
    ''' ones. The same record objects are moved into a new ObservableCollection, which replaces
    ''' ProgrammInfos.Monatsdatensätze. The function always returns True.
    ''' </summary>
    Private Function ChangeColor() As Boolean
        Dim NewACDatensaetze As New ObservableCollection(Of Record)
        For Each Satz In ProgrammInfos.Monatsdatensätze
            If Satz.Art = "Ausgabe" Then
                Satz.Farbe = Repository.Settings.AusgabenFarbe
                Satz.ArtÜbersetzt = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
            Else
                Satz.Farbe = Repository.Settings.EinnahmenFarbe
                Satz.ArtÜbersetzt = lng.GetValue("Global", "RevenueItem", "Einnahme")
            End If
            NewACDatensaetze.Add(Satz)
        Next
        ProgrammInfos.Monatsdatensätze = NewACDatensaetze
        Return True
    End Function
#End Region

End Class
End Namespace
