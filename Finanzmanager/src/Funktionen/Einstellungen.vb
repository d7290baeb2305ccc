' Keeps the application's XML settings file complete and copies its values onto the shared
' Repository objects. Programm_xml_prüfen makes sure the folder, the file, every expected node and
' the default attributes exist. Einstellungen_laden then reads those values into
' Repository.Datenbank, Repository.Settings and Repository.ProgrammInfos, and asks the user for a
' database through a dialog when no usable path is stored. The database and backup methods write
' changed values back to the same file, whose path always comes from My.Settings.XMLPath.
' Collaborators are resolved from the Unity container on each use rather than held in fields.
Imports System.Windows
Imports System.Windows.Media
Imports Finanzmanager.PrivateTypes.Enum
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.Funktionen
''' <summary>
''' Beyond the container it keeps no settings state of its own; all values live in the XML file and
''' in the resolved Repository.
''' </summary>
Public Class Einstellungen
    Implements IDisposable

    Dim _XMLPath As String
    Dim _MeldungUpdatesucheAus As Boolean = False
    ''' <summary>
    ''' Container passed to the constructor; every resolving property below depends on it, so a
    ''' Nothing container fails on first use.
    ''' </summary>
    Dim _IUContainer As IUnityContainer
#Region "Properties"
    Private Property IUContainer As IUnityContainer
        Get
            Return _IUContainer
        End Get
        Set(value As IUnityContainer)
            _IUContainer = value
        End Set
    End Property
    ''' <summary>
    ''' Each access resolves again from the container; whether repeated calls get one shared
    ''' instance depends on how the type was registered, not on this class.
    ''' </summary>
    Private ReadOnly Property XMLClass As Global.Contracts.Xml.IXml
        Get
            Return IUContainer.Resolve(Of Global.Contracts.Xml.IXml)()
        End Get
    End Property
    Private ReadOnly Property Repository As Data.Repositories.Repository
        Get
            Return IUContainer.Resolve(Of Data.Repositories.Repository)()
        End Get
    End Property
    Private ReadOnly Property lng As Global.Contracts.Repository.ILngRepository
        Get
            Return IUContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)()
        End Get
    End Property
    Private ReadOnly Property Statusbalken As ViewModel.Control.Statusbalken
        Get
            Return IUContainer.Resolve(Of ViewModel.Control.Statusbalken)()
        End Get
    End Property
    ''' <summary>
    ''' Every read and write in this class targets this path, read from application settings on each
    ''' access; the existence check in Programm_xml_prüfen reads the same setting directly.
    ''' </summary>
    Private ReadOnly Property XMLDok As String
        Get
            Return My.Settings.XMLPath
        End Get
    End Property
#End Region

#Region "XML bearbeiten"
    ''' <summary>
    ''' Only stores the container; no file access happens until Programm_xml_prüfen or
    ''' Einstellungen_laden is called.
    ''' </summary>
    Public Sub New(IUContainer As IUnityContainer)
        Me.IUContainer = IUContainer
    End Sub
    ''' <summary>
    ''' Must run before Einstellungen_laden, which reads most values without checking for them and
    ''' relies on this method to have created every node and default. Steps run as folder, then file
    ''' with its root element, then nodes, then attributes.
    ''' </summary>
    Public Sub Programm_xml_prüfen()
        'ist AppData-Verzeichnis vorhanden?
        If Not IO.Directory.Exists(IO.Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString(), "SybeTro")) Then
            'AppData+Ordner erstellen
            IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString(), "SybeTro"))
        End If

        ' Only a missing file is created; an existing file is kept and completed by the checks
        ' below, so values already stored by the user survive.
        If Not IO.File.Exists(My.Settings.XMLPath) Then
            XMLClass.XMLDok_erstellen(XMLDok, "Finanzmanager")
        End If

        ' Node creation has to come before the content check, because the attribute writes there
        ' target these nodes.
        Programm_xml_Knotencheck()
        Programm_xml_inhaltcheck()
    End Sub
    ''' <summary>
    ''' Adds each missing node under its parent. Parents are created before their children in this
    ''' sequence (Einstellungen and Infos first, then their groups, then leaves such as
    ''' Report/MarginLeft), so each new child is added to a parent that already exists. Existing
    ''' nodes are left untouched, so once all nodes exist a repeated run changes nothing.
    ''' </summary>
    Private Sub Programm_xml_Knotencheck()
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager", "Einstellungen")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Infos") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager", "Infos")
        End If

        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Datenbank") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Datenbank")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Animation") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Animation")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Exportordner") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Exportordner")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Backup")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "ListviewEinAus")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Report")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Web") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Web")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Sprache") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen", "Sprache")
        End If

        ' Lastbackup sits under Infos, not under Einstellungen; Einstellungen_laden and
        ' BackupErstellen read and write exactly this path.
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Infos/Lastbackup") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Infos", "Lastbackup")
        End If

        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report/MarginLeft") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Report", "MarginLeft")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report/MarginTop") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Report", "MarginTop")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report/MarginRight") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Report", "MarginRight")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report/MarginBottom") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Report", "MarginBottom")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Report/ReportTitle") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Report", "ReportTitle")
        End If

        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Web", "AutoSearch")
        End If


        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/Backuppath") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "Backuppath")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupByClose") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "BackupByClose")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounter") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "BackupCounter")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounterMax") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "BackupCounterMax")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupName") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "BackupName")
        End If
        If Not XMLClass.KnotenExists(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupIntervall") Then
            XMLClass.Knoten_anlegen(XMLDok, "Finanzmanager/Einstellungen/Backup", "BackupIntervall")
        End If
    End Sub
    Private Sub Programm_xml_inhaltcheck()
        Allgemeine_Knotencheck()
        Report_Knotencheck()
        Backup_Knotencheck()
    End Sub
    ''' <summary>
    ''' Writes a default only when the attribute is absent, so an attribute that exists but is empty
    ''' keeps its empty value. Empty database Path, Name and Key form the not-configured state that
    ''' Datenbankpfad_laden detects.
    ''' </summary>
    Private Sub Allgemeine_Knotencheck()
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path", "")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name", "")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key", "")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Exportordner", "Path") Then
            ' The default export folder is an Export subfolder of the application directory; the
            ' folder itself is not created here.
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Exportordner", "Path", IO.Path.Combine(My.Application.Info.DirectoryPath + "\", "Export"))
        End If

        ' Colours are stored as text and copied unchanged into Repository.Settings by
        ' Einstellungen_laden.
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Einnahmen") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Einnahmen", "#2AA736")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Ausgaben") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Ausgaben", "#FF2A5BA7")
        End If
        ' Stored as "True"/"False" text because Einstellungen_laden parses it with
        ' Convert.ToBoolean, which throws on other text and makes the whole load fail.
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Animation", "IsEnabled") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Animation", "IsEnabled", "True")
        End If

        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch", "Value", "False")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch", "ShowMessage") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch", "ShowMessage", "False")
        End If

        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Infos/Lastbackup", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Infos/Lastbackup", "Value", "")
        End If

        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Sprache", "Value") Then
            ' The language default is taken from the system language only when the attribute is
            ' first created; an existing value is never replaced here.
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Sprache", "Value", Allgemeines.GetSystemLanguageLongFormat(""))
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other checks, this one tests for an empty value rather than a missing attribute,
    ''' so a margin or title cleared to "" is reset to its default as well. Each margin defaults to
    ''' 25, which Einstellungen_laden turns into a Thickness of 25 on left, top, right and bottom.
    ''' </summary>
    Private Sub Report_Knotencheck()
        If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginLeft", "Value") = "" Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Report/MarginLeft", "Value", "25")
        End If
        If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginTop", "Value") = "" Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Report/MarginTop", "Value", "25")
        End If
        If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginRight", "Value") = "" Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Report/MarginRight", "Value", "25")
        End If
        If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginBottom", "Value") = "" Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Report/MarginBottom", "Value", "25")
        End If
        If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/ReportTitle", "Value") = "" Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Report/ReportTitle", "Value", "FinanzmanagerV8 Report")
        End If
    End Sub
    ''' <summary>
    ''' BackupCounter starts at 0, so the first BackupErstellen writes backup number 1;
    ''' BackupCounterMax 5 makes the file numbers cycle 1 to 5; BackupIntervall 3 is the day
    ''' threshold BackupErstellenCheck compares against.
    ''' </summary>
    Private Sub Backup_Knotencheck()
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/Backuppath", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/Backuppath", "Value", "")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupByClose", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupByClose", "Value", "False")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounter", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounter", "Value", "0")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounterMax", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounterMax", "Value", "5")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupName", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupName", "Value", "")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupIntervall", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupIntervall", "Value", "3")
        End If
        If Not XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Infos/Lastbackup", "Value") Then
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Infos/Lastbackup", "Value", "")
        End If
    End Sub

    ''' <summary>
    ''' Returns True once the database path and every setting are loaded into the Repository.
    ''' Returns False if the database dialog fails or is closed, if creating a new database fails,
    ''' or on any exception, which is shown to the user and passed to the global handler.
    ''' </summary>
    Public Function Einstellungen_laden() As Boolean
        Try
            If Not Datenbankpfad_laden() Then
                ' Reached only when no stored path points at an existing file; the dialog title
                ' comes from the language repository with a German fallback.
                Dim test = IUContainer.Resolve(Of ViewModel.Window.MsgBoxAnlegen)(New ResolverOverride() {New ParameterOverrides From {{"Name", lng.GetValue("MsgBoxAnlegen", "Title", "Datenbankverwaltung")}}})
                Dim wc As New Special.WindowController
                ' A dialog that does not report success ends the load with False before any
                ' setting is read.
                If Not wc.ShowDialog(test, Nothing) Then
                    Return False
                End If
                ' Abort falls back to Finanzen.mdb in the application directory without checking
                ' that it exists; Open takes the chosen file; New also creates the database and
                ' stops on failure; Close and Error end the load. Any other result falls through
                ' and saves whatever path Repository currently holds.
                Select Case test.GetDialogResult
                    Case WindowResults.Abort
                        Repository.Datenbank.Pfad = IO.Path.Combine(My.Application.Info.DirectoryPath, "Finanzen.mdb")
                    Case WindowResults.Close
                        Return False
                    Case WindowResults.Open
                        Repository.Datenbank.Pfad = test.GetDatabasePath
                    Case WindowResults.New
                        Repository.Datenbank.Pfad = test.GetDatabasePath
                        Dim DBClass As Datenbank.General.Datenbank = IUContainer.Resolve(Of Datenbank.General.Datenbank)()
                        If DBClass.Datenbank_erstellen = False Then
                            Return False
                        End If
                    Case WindowResults.Error
                        Return False
                End Select
                ' Key, Path and Name are persisted only on this dialog branch, so the next start
                ' finds the path and skips the dialog as long as the file exists. Name is the
                ' file-name part of the path; for example, a path ending in \Daten\Finanzen.mdb
                ' gives Finanzen.mdb.
                XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key", Repository.Datenbank.AESPasswortString)
                XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path", Repository.Datenbank.Pfad)
                XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name", New IO.FileInfo(Repository.Datenbank.Pfad).Name)
            End If
            ' From here on values come from the XML file, whether they were just written above or
            ' were already stored.
            Repository.Datenbank.Name = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name")
            ' A missing Key attribute resets both password fields to empty and writes an empty
            ' Key, so later loads take the first branch.
            If XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key") Then
                Repository.Datenbank.AESPasswortString = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key")
            Else
                Repository.Datenbank.AESPasswortString = ""
                Repository.Datenbank.Passwort = ""
                XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Key", "")
            End If
            ' Backup values are assigned as read; any conversion of the counter, maximum and
            ' interval text is left to the property types of Repository.Settings.
            Repository.Settings.Backuppfad = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/Backuppath", "Value")
            ' Only the text "True" enables backup on close; any other stored value, including an
            ' empty one, leaves it off.
            If XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupByClose", "Value") = "True" Then
                Repository.Settings.BackupByClose = True
            Else
                Repository.Settings.BackupByClose = False
            End If
            Repository.Settings.BackupCounter = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounter", "Value")
            Repository.Settings.BackupMaxCounter = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounterMax", "Value")
            Repository.Settings.Backupname = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupName", "Value")
            Repository.Settings.Backupintervall = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupIntervall", "Value")
            Repository.Datenbank.LastBackup = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Infos/Lastbackup", "Value")

            ' Each margin string is converted to Double implicitly; with the defaults this yields
            ' Thickness(25, 25, 25, 25). A non-numeric value throws and the Catch ends the load
            ' with False.
            Repository.ProgrammInfos.ReportMargin = New Thickness(XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginLeft", "Value"), XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginTop", "Value"), XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginRight", "Value"), XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/MarginBottom", "Value"))
            Repository.ProgrammInfos.ReportTitle = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Report/ReportTitle", "Value")

            ' Convert.ToBoolean accepts only "True" or "False" in any letter case; other text
            ' throws and the whole load returns False.
            Repository.Settings.AutoSearch = Convert.ToBoolean(XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Web/AutoSearch", "Value"))

            Repository.Settings.EinnahmenFarbe = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Einnahmen")
            Repository.Settings.AusgabenFarbe = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/ListviewEinAus", "Ausgaben")

            Repository.Settings.AnimateCharts = Convert.ToBoolean(XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Animation", "IsEnabled"))

            'Backupinformation im Statusbalken einblenden
            Statusbalken.ReportUpdate()
            Return True
        Catch ex As Exception
            ' ex is replaced by the result of CreateNewException, built from the localized hint to
            ' delete the settings file and the original exception; that Message is what the user
            ' sees.
            ex = CreateNewException(lng.GetValue("Einstellungen", "LoadXmlErr", "Leider ist beim Laden der Einstellungen ein Fehler aufgetreten." & vbNewLine & "Falls dieser Fehler erneut auftritt, so löschen Sie bitte die ''Einstellungen.xml'' im Programmverzeichnis." & vbNewLine & "Anschließend wird diese Datei neu erstellt und mit Standardwerten gefüllt."), ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a non-empty Path attribute exists and the file it names exists. As a
    ''' side effect Repository.Datenbank.Pfad is set to the stored path even when that file is
    ''' missing. An absent or empty Path is written back as an empty attribute before returning
    ''' False.
    ''' </summary>
    Private Function Datenbankpfad_laden() As Boolean
        If XMLClass.Attribut_vorhanden(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path") And Not XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path") = "" Then
            Repository.Datenbank.Pfad = XMLClass.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path")
            If Not IO.File.Exists(Repository.Datenbank.Pfad) Then
                Return False
            Else
                Return True
            End If
        Else
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path", "")
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Creates a new database at a file the user picks and restarts the application so the new path
    ''' takes effect. An existing file of that name is deleted first; if the delete fails the error
    ''' is only shown and creation still goes ahead. Any other exception is shown in a message box
    ''' and the method returns without restarting.
    ''' </summary>
    Public Sub NeueDatenbankAnlegen()
        Dim fd As New Microsoft.Win32.SaveFileDialog
        Try
            With fd
                .InitialDirectory = "C:\"
                .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
                .FilterIndex = 1
            End With
            ' ShowDialog returns a nullable Boolean; a cancelled dialog gives False and skips
            ' everything.
            If fd.ShowDialog Then
                Repository.Datenbank.Pfad = fd.FileName
                Dim DBClass As Datenbank.General.Datenbank = IUContainer.Resolve(Of Datenbank.General.Datenbank)()
                If IO.File.Exists(fd.FileName) Then
                    Try
                        IO.File.Delete(fd.FileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Message)
                    End Try
                End If

                ' A failed creation returns silently here, with Repository.Datenbank.Pfad already
                ' set to the chosen file name.
                If DBClass.Datenbank_erstellen() = False Then
                    Exit Sub
                End If

                Dim msgtext As String = lng.GetValue("Einstellungen", "NewDBOk", "Anwendung muss neugestartet werden, so dass die Änderungen übernommen werden.")
                MsgBox(msgtext, MsgBoxStyle.Information)

                'Anwendung neustarten
                RestartApplication()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Opening writes Path and Name to the XML file before restarting, so the next start loads the
    ''' chosen database through Datenbankpfad_laden; the Key attribute is left as it was. There is
    ''' no Try here, so exceptions reach the caller.
    ''' </summary>
    Public Sub NeueDatenbankOeffnen()
        Dim fd As New Microsoft.Win32.OpenFileDialog
        With fd
            .InitialDirectory = "C:\"
            .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
            .FilterIndex = 1
        End With
        If fd.ShowDialog = True Then
            Repository.Datenbank.Pfad = fd.FileName
            Dim DBClass As Datenbank.General.Datenbank = IUContainer.Resolve(Of Datenbank.General.Datenbank)()
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path", Repository.Datenbank.Pfad)
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name", New IO.FileInfo(Repository.Datenbank.Pfad).Name)

            Dim msgtext As String = lng.GetValue("Einstellungen", "NewDBOk", "Anwendung muss neugestartet werden, so dass die Änderungen übernommen werden.")
            MsgBox(msgtext, MsgBoxStyle.Information)

            'Anwendung neustarten
            RestartApplication()
        End If
    End Sub

    ''' <summary>
    ''' Clearing Path and Name makes the next Einstellungen_laden find no path and show the database
    ''' dialog again; errors while writing are ignored.
    ''' </summary>
    Public Sub DatenbankpfadAusXmlLöschen()

        Try

            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Path", "")
            XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Datenbank", "Name", "")

        Catch ex As Exception

        End Try

    End Sub

#Region "Backup"

    ''' <summary>
    ''' Copies the database file into the backup folder under the rotating name
    ''' "&lt;counter&gt;_&lt;Backupname&gt;", overwriting an older backup with the same number. The
    ''' counter advances before the copy: with BackupMaxCounter 5, counter 2 becomes 3 and the file
    ''' is 3_&lt;name&gt;, while counter 5 or above wraps to 1. The new counter and timestamp are
    ''' written to the XML only after a successful copy, and the status bar is refreshed in Finally
    ''' on every path. Returns True only when the copy succeeds.
    ''' </summary>
    Public Function BackupErstellen() As Boolean
        Try
            ' Reset to black at the start so that a red warning from an earlier failed run does
            ' not stay visible.
            Statusbalken.MessageColor = New SolidColorBrush(Colors.Black)
            If Repository.Settings.Backuppfad <> "" Then
                If IO.Directory.Exists(Repository.Settings.Backuppfad) Then
                    If Repository.Settings.BackupCounter >= Repository.Settings.BackupMaxCounter Then
                        Repository.Settings.BackupCounter = 1
                    Else
                        Repository.Settings.BackupCounter = Repository.Settings.BackupCounter + 1
                    End If
                    Try
                        IO.File.Copy(Repository.Datenbank.Pfad, IO.Path.Combine(Repository.Settings.Backuppfad, Repository.Settings.BackupCounter.ToString & "_" & Repository.Settings.Backupname), True)
                        XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Einstellungen/Backup/BackupCounter", "Value", Repository.Settings.BackupCounter.ToString)

                        ' BackupErstellenCheck reads this date back in exactly this format, so
                        ' changing it affects the day difference computed there.
                        Repository.Datenbank.LastBackup = Format(Now(), "dd.MM.yyyy HH:mm:ss")
                        XMLClass.XML_Wert_Speichern(XMLDok, "Finanzmanager/Infos/Lastbackup", "Value", Repository.Datenbank.LastBackup)
                        Return True
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                        Application.GlobalExceptionHandler(ex)
                        ' A failed copy shows the same red missing-folder warning in the status
                        ' bar as a missing folder does.
                        Statusbalken.BackupMessage = lng.GetValue("Einstellungen", "NoBackupFolder", "ACHTUNG: Ordner für Backup existiert nicht.")
                        Statusbalken.MessageColor = New SolidColorBrush(Colors.Red)
                        Return False
                    End Try
                Else
                    ' The folder is configured but gone: there is no message box, only the red
                    ' status-bar warning.
                    Statusbalken.BackupMessage = lng.GetValue("Einstellungen", "NoBackupFolder", "ACHTUNG: Ordner für Backup existiert nicht.")
                    Statusbalken.MessageColor = New SolidColorBrush(Colors.Red)
                    Return False
                End If
            Else
                ' With no backup folder the user gets a message box, and the method falls through
                ' to Return False.
                MsgBox(lng.GetValue("Einstellungen", "CreatBackupErr", "Es wurde kein Backup-Ordner angegeben."), MsgBoxStyle.Exclamation)
            End If
            Return False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(CreateNewException("Function[BackupErstellen]", ex))
            Return False
        Finally
            Statusbalken.ReportUpdate()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether to back up now. When BackupByClose is True a backup is made on every call;
    ''' otherwise one is made only if a backup folder is set and the days since
    ''' Repository.Datenbank.LastBackup reach Backupintervall.
    ''' </summary>
    Public Sub BackupErstellenCheck()
        If Not Repository.Settings.BackupByClose Then

            If Not Repository.Settings.Backuppfad = "" Then
                Dim letztesBackup As Date
                Dim tagediff As Integer
                ' heute is midnight of the current day.
                Dim heute As Date = Today

                If Not Repository.Datenbank.LastBackup = "" Then
                    Try
                        ' Parses the exact format BackupErstellen writes; an unparseable or empty
                        ' value falls back to a fixed early date, which makes a backup due unless
                        ' the interval is very large.
                        letztesBackup = Date.ParseExact(Repository.Datenbank.LastBackup, "dd.MM.yyyy HH:mm:ss", Globalization.CultureInfo.CurrentCulture)
                    Catch ex As Exception
                        letztesBackup = "1/1/2009"
                    End Try
                Else
                    letztesBackup = "1/1/2009"
                End If

                ' DayOfYear counts days between the two dates in the same way as Day, measured up
                ' to midnight today. With the default interval 3, a backup made yesterday gives a
                ' difference below 3 and nothing happens, while one made a week ago leads to
                ' BackupErstellen.
                tagediff = DateDiff(DateInterval.DayOfYear, letztesBackup, heute)
                If tagediff >= Repository.Settings.Backupintervall Then
                    BackupErstellen()
                End If
            End If

        Else
            'Backup anlegen
            BackupErstellen()
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose; nothing is released, because the class holds no resources beyond
    ''' the container reference.
    ''' </summary>
    Private disposedValue As Boolean ' So gehen Sie zum Erkennen redundanter Aufrufe vor

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' SuppressFinalize does not change behaviour here, because the class declares no finalizer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
End Namespace
