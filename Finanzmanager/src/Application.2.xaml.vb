' Starts the WPF application and manages its lifetime. OnStartup fixes the formatting culture,
' reads command-line arguments, builds the Unity container and registers shared singletons. It
' then shows the disabled main window and a splash screen, and hands the slow work to a
' BackgroundWorker. StartApplication runs on that worker as a chain of checks: settings, database
' password and tables, version update, columns and default user. Any step that returns False ends
' the chain, and RunWorkerCompleted then shuts down with the exit code that step stored in the
' Repository. The shared error handlers log through the container's ILogger, and closing the main
' window runs a backup check and shuts down.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup

Imports ACB.Calculator
Imports ACB.Settings
Imports ACB.Standards

Imports Caliburn.Micro

Imports Contracts.Database
Imports Contracts.Language
Imports Contracts.Log
Imports Contracts.Repository
Imports Contracts.Xml

Imports Finanzmanager.Data
Imports Finanzmanager.Data.General
Imports Finanzmanager.Data.Languages
Imports Finanzmanager.Data.Reader
Imports Finanzmanager.Data.Repositories
Imports Finanzmanager.Datenbank
Imports Finanzmanager.Datenbank.Einstellungen
Imports Finanzmanager.Datenbank.General
Imports Finanzmanager.Datenbank.Tabellen
Imports Finanzmanager.Datenbank.Updater
Imports Finanzmanager.Funktionen
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.Special
Imports Finanzmanager.View.Window
Imports Finanzmanager.ViewModel.Control
Imports Finanzmanager.ViewModel.Window

Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Unity.Configuration

Imports WebUpdater

''' <summary>
''' Interaktionslogik für "Application.xaml"
''' </summary>
Partial Public Class Application
    ''' <summary>
    ''' Shared, so the shared exception handlers can resolve the logger without an Application
    ''' instance.
    ''' </summary>
    Private Shared _IUContainer As IUnityContainer
    Private SplashScreen As Finanzmanager.View.Window.SplashScreen
    Private lng As ILngRepository
    Private Updater As WebUpdater.Updater
    Private WithEvents UpdateCaller As UpdateCaller
    ''' <summary>
    ''' The worker runs StartApplication off the UI thread, and its completion handler returns to
    ''' the UI thread to finish or abort startup.
    ''' </summary>
    Private WithEvents LoadBgw As New BackgroundWorker With {.WorkerSupportsCancellation = True}

    ''' <summary>
    ''' Global access point to the container; it stays Nothing until OnStartup assigns it.
    ''' </summary>
    Public Shared Property IUContainer As IUnityContainer
        Get
            Return _IUContainer
        End Get
        Set(value As IUnityContainer)
            _IUContainer = value
        End Set
    End Property

#Region "Startup"

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        Try

            ' Hooked first, so failures in any later startup step that escape the Try still reach
            ' the log and message box.
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnexpectedErrorHandler

            ' WPF bindings format numbers and dates as en-US by default; overriding the metadata
            ' makes every element use the current culture.
            FrameworkElement.LanguageProperty.OverrideMetadata(
                GetType(FrameworkElement),
                New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)))

            'Argumente laden
            LoadArguments()

            'Container initaliseren
            IUContainer = InitializeContainer()
            ' InitializeContainer reports its own error and returns Nothing, so this throw sends
            ' control to LoadFailed.
            If IsNothing(IUContainer) Then
                Throw New Exception("Container is empty!")
            End If

            ' The logger is registered before the remaining startup steps, because
            ' GlobalExceptionHandler resolves it for every logged error.
            IUContainer.RegisterInstance(Of ILogger)(New Logger(CStr(My.Settings("LogFile"))))
            ' RegisterInstance makes the container return this same object on every Resolve, so
            ' all steps and view models share one Repository and one language repository.
            IUContainer.RegisterInstance(Of Repository)(New Repository())
            IUContainer.RegisterInstance(Of ILngRepository)(New Language())
            lng = IUContainer.Resolve(Of ILngRepository)

            LoadLanguage()

            ' Resolved once and then registered as an instance, so every later resolution of
            ' Statusbalken returns this object.
            Dim Statusbalken = IUContainer.Resolve(Of Statusbalken)()
            IUContainer.RegisterInstance(Statusbalken)

            EmbeddedDLLs.Init()

            ' Runs before the main window and its view model are resolved, so database limits,
            ' provider strings and schema streams are set before anything can read them.
            EinstellungenSetzen(IUContainer.Resolve(Of Repository)())

            Dim mnw = IUContainer.Resolve(Of Finanzmanager.View.Window.MainWindow)()

            AddHandler mnw.Closing, AddressOf MainWindowClosing
            Dim vm As Finanzmanager.ViewModel.Window.MainWindow = IUContainer.Resolve(Of Finanzmanager.ViewModel.Window.MainWindow)(New ParameterOverride("Name", My.Application.Info.ProductName))

            AddHandler vm.CloseApplication, Sub() mnw.Close()

            ' WPF sets MainWindow to the first Window created, which is mnw resolved above, so the
            ' view model reaches that window before the explicit assignment.
            MainWindow.DataContext = vm

            ' The window ignores mouse input while the background load runs.
            mnw.IsHitTestVisible = False
            MainWindow = mnw
            mnw.Show()

            SplashScreen = IUContainer.Resolve(Of Finanzmanager.View.Window.SplashScreen)
            SplashScreen.Show()

            ' OnStartup returns at this point; startup continues in LoadBgw_DoWork and
            ' LoadBgw_RunWorkerCompleted.
            LoadBgw.RunWorkerAsync()

        Catch ex As Exception
            LoadFailed(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the application with exit code 1, logs the exception and tells the user.
    ''' </summary>
    Private Sub LoadFailed(ex As Exception)
        Current.Shutdown(1)
        GlobalExceptionHandler(ex)
        MsgBox("Error loading Application!" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
    End Sub

    Private Sub LoadBgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles LoadBgw.DoWork
        ' Waits one second on the worker thread before the checks begin.
        Thread.Sleep(1000)
        ' An exception thrown here is not caught; the BackgroundWorker passes it to
        ' RunWorkerCompleted as e.Error.
        e.Result = StartApplication()
    End Sub

    Private Sub LoadBgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles LoadBgw.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            LoadFailed(e.Error)
            Exit Sub
        End If

        ' False means a step refused to continue. For example, a failed password check stores exit
        ' code 10, and that becomes the process exit code.
        If Not e.Result Then
            Current.Shutdown(IUContainer.Resolve(Of Repository).Settings.ApplicationExitCode)
            Exit Sub
        End If

        ' Content is read only after every check has passed, and on the UI thread.
        IUContainer.Resolve(Of ContentReader).ReadAll(False)

        SplashScreen.Close()
        ' Passes the AutoSearch node's ShowMessage attribute, so that attribute text must parse as
        ' a Boolean.
        CheckAutoUpdateOn(Convert.ToBoolean(IUContainer.Resolve(Of IXml).XML_Wert_lesen(My.Settings.XMLPath,
                                                                                        "Finanzmanager/Einstellungen/Web/AutoSearch",
                                                                                        "ShowMessage")))
    End Sub

    Public Function StartApplication() As Boolean
        Dim Repository As Repository = IUContainer.Resolve(Of Repository)()
        ' Marks the program as starting for any code that reads this flag during the checks below.
        Repository.ProgrammInfos.IsProgrammStart = True

        If Not LoadSettings(Repository) Then Return False

        If Not CheckDatabase(Repository) Then Return False

        If Not CheckDatabaseVersion(Repository) Then Return False

        If Not CheckDatabaseColums(Repository) Then Return False

        If Not LoadDefaultUser(Repository) Then Return False

        ' Runs on the worker thread; the update check itself is started asynchronously by
        ' UpdateCaller.
        If Repository.Settings.AutoSearch Then CheckForUpdates()

        Return True
    End Function

    Private Function LoadLanguage() As Boolean
        'Sprachdatei laden (default Deutsch)
        Dim ReadLanguage = IUContainer.Resolve(Of ReadLanguageFile)
        ' The returned value is not checked by OnStartup, so after the message box startup goes
        ' on.
        If Not ReadLanguage.LoadLanguage(Allgemeines.GetLanguageFile(), Allgemeines.GetLanguage(IUContainer)) Then
            MsgBox("Fehler beim Laden der Sprachdatei." & vbNewLine & "Error while loading language file.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Return True
    End Function

    Private Function LoadSettings(Repository As Repository) As Boolean
        Using Einstellungen = IUContainer.Resolve(Of Finanzmanager.Funktionen.Einstellungen)()
            ' Checks the program's XML file before the settings are loaded from it.
            Einstellungen.Programm_xml_prüfen()

            If Not Einstellungen.Einstellungen_laden() Then
                ' Exit code 1001 marks a settings load failure.
                Repository.Settings.ApplicationExitCode = 1001
                Return False
            End If

            Return True
        End Using
    End Function

    Private Function CheckDatabase(Repository As Repository) As Boolean
        Dim Datenbank = IUContainer.Resolve(Of Finanzmanager.Datenbank.General.Datenbank)()

        'Datenbankkennwort abfragen
        If Not Datenbank.CheckPassword() Then
            ' Exit code 10 marks a rejected database password; table verification is skipped in
            ' that case.
            Repository.Settings.ApplicationExitCode = 10
            Return False
        End If

        Dim Tables = IUContainer.Resolve(Of TabellenVerwalten)()

        ' The table check result is returned directly; no exit code is stored on this path.
        Return Tables.CheckTables()
    End Function

    Private Function LoadDefaultUser(Repository As Repository) As Boolean
        Using MultiUser As MultiUser = IUContainer.Resolve(Of MultiUser)
            ' The user list is read first, so an empty database can be given a default user.
            Repository.ProgrammInfos.ListDatabaseUser = MultiUser.GetAllUser()

            If Repository.ProgrammInfos.ListDatabaseUser.Count <= 0 Then
                ' The default user gets its name from the language file, falling back to
                ' "Standard", and an empty password; exit code 120 marks a failure to create it.
                If Not MultiUser.CreateNewUser(New User With {.isDefault = True,
                                                               .Name = lng.GetValue("Global", "DefaultUserName", "Standard"),
                                                               .Passwort = String.Empty}) Then
                    Repository.Settings.ApplicationExitCode = 120
                    Return False
                End If
            End If

            Dim NewUser As User = MultiUser.GetUserInformation("", 0)

            ' Without a user to start with, startup stops.
            If IsNothing(NewUser) Then Return False

            ' A user with a password is loaded through LoadUser, and if that fails the block
            ' button is disabled. A user without a password becomes the active user directly.
            If Not String.IsNullOrWhiteSpace(NewUser.Passwort) Then
                If Not MultiUser.LoadUser(NewUser, "") Then
                    Repository.ProgrammInfos.IsBlockButtonEnabled = False
                End If
            Else
                Repository.ProgrammInfos.AktiverUser = NewUser
            End If

            ' Read again so the list contains a user created above.
            Repository.ProgrammInfos.ListDatabaseUser = MultiUser.GetAllUser
        End Using

        Return True
    End Function

    Private Function CheckDatabaseVersion(Repository As Repository) As Boolean
        Dim DatabaseUpdater = IUContainer.Resolve(Of IDatabaseUpdater)()
        Dim Database = IUContainer.Resolve(Of IDatabase)()

        ' The version is read with the stored password and path before any comparison.
        Repository.Datenbank.DatabaseInfos = Database.GetDBInfos(Repository.Datenbank.Passwort, Repository.Datenbank.Pfad)

        ' Three cases: a newer database stops startup, an equal version passes unchanged, and an
        ' older one falls through to the update below.
        If Repository.Datenbank.DatabaseInfos.Version > Repository.Datenbank.RequiredDatabaseVersion Then
            MsgBox(lng.GetValue("Application",
                                "HigherVersionError",
                                "Die Datenbankversion ist höher, als die von dieser Version von FinanzmanagerV8 unterstützte."),
                   MsgBoxStyle.Exclamation)
            Return False
        ElseIf Repository.Datenbank.DatabaseInfos.Version = Repository.Datenbank.RequiredDatabaseVersion Then
            'Database is fine!
            Return True
        End If

        Dim TmpDB As String = String.Empty
        Try
            ' A temporary copy of the database is made before updating, and the Finally block
            ' deletes it whether the update succeeds or throws.
            TmpDB = Allgemeines.CreateTmpDB(Repository.Datenbank.Pfad)

            With Repository.Datenbank
                Return DatabaseUpdater.CheckDatabase(.RequiredDatabaseVersion, .Pfad, .Passwort, .Connection)
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
            GlobalExceptionHandler(ex)
            ' Exit code 130 marks an exception during the database update.
            Repository.Settings.ApplicationExitCode = 130

            Return False
        Finally
            If IO.File.Exists(TmpDB) Then
                Try
                    ' A failure to delete the copy is only logged, so it does not change the
                    ' update result.
                    Kill(TmpDB)
                Catch exKill As Exception
                    GlobalExceptionHandler(New Exception("Datenbankbackup konnte nicht gelöscht werden!", exKill))
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' The parameter holds the ShowMessage flag. The prompt appears only when automatic search is
    ''' off and that flag is False.
    ''' </summary>
    Private Sub CheckAutoUpdateOn(MeldungUpdatesucheAus As Boolean)
        If Not IUContainer.Resolve(Of Repository).Settings.AutoSearch AndAlso Not MeldungUpdatesucheAus Then
            If MsgBox(lng.GetValue("Einstellungen",
                                   "UpdateDisabeld",
                                   "Im Moment ist die automatische Suche nach Updates deaktiviert. " & vbNewLine &
                                   "Möchten Sie diese jetzt aktivieren?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' On Yes, the change goes both to the XML file, for later starts, and to the
                ' in-memory settings, for this session.
                IUContainer.Resolve(Of IXml).XML_Wert_Speichern(My.Settings.XMLPath,
                                                                      "Finanzmanager/Einstellungen/Web/AutoSearch",
                                                                      "Value",
                                                                      "True")
                IUContainer.Resolve(Of Repository).Settings.AutoSearch = True
            End If

            ' ShowMessage is set to True whatever the answer, so the prompt is shown at most once
            ' until the XML is changed.
            IUContainer.Resolve(Of IXml).XML_Wert_Speichern(My.Settings.XMLPath,
                                                                  "Finanzmanager/Einstellungen/Web/AutoSearch",
                                                                  "ShowMessage",
                                                                  "True")
        End If
    End Sub

    Private Function CheckDatabaseColums(Repository As Repository) As Boolean
        Dim DatabaseChecker = IUContainer.Resolve(Of IDatabaseChecker)()

        ' Runs after any version update above, so the columns are checked against the updated
        ' schema.
        Return DatabaseChecker.CheckDatabase(Repository.Datenbank.Connection)
    End Function

    Private Sub CheckForUpdates()
        Dim UpdaterInfos As New UpdateInfos()

        ' The running assembly version is passed as the version to compare against the version
        ' file at VersionUrl.
        Updater = New WebUpdater.Updater(My.Application.Info.Version)
        Updater.VersionFileURL = UpdaterInfos.VersionUrl
        ' Assigning the WithEvents field connects the UpdateCaller_* handlers below to this
        ' instance.
        UpdateCaller = New UpdateCaller(Updater, False)
        UpdateCaller.Check4UpdateAsync(5000)
    End Sub

    Private Sub UpdateCaller_AbortOperation() Handles UpdateCaller.AbortOperation
    End Sub

    Private Sub UpdateCaller_NoUpdateFound() Handles UpdateCaller.NoUpdateFound
    End Sub

    Private Sub UpdateCaller_ServerError() Handles UpdateCaller.ServerError
    End Sub

    ''' <summary>
    ''' Only a found update is reported to the user; abort, no update found and server error are
    ''' ignored.
    ''' </summary>
    Private Sub UpdateCaller_UpdateFound() Handles UpdateCaller.UpdateFound
        Dim Update_found As String = lng.GetValue("CheckForUpdates",
                                                    "UpdateAvailable",
                                                    "Es ist eine neue Version von <PROGRAMNAME> verfügbar." & vbNewLine &
                                                    "Sie können die neue Version über die Schaltfläche ''Nach Updates suchen...'' im Menü ''Hilfe'' laden.")
        ' Puts the assembly title in place of the <PROGRAMNAME> token in the localized text.
        Update_found = Allgemeines.ReplaceString(Update_found, "<PROGRAMNAME>", My.Application.Info.Title)
        MsgBox(Update_found, MsgBoxStyle.Information)
    End Sub

#End Region

#Region "Container"

    ''' <summary>
    ''' Configures a new container from the application configuration's unity section. On any error
    ''' it shows and logs the error and returns Nothing.
    ''' </summary>
    Private Function InitializeContainer() As IUnityContainer
        Try
            Dim MyContainer As New UnityContainer
            Dim MySection As UnityConfigurationSection = System.Configuration.ConfigurationManager.GetSection("unity")
            UnityConfigurationSection.CurrentSection.Configure(MyContainer)

            Return MyContainer

        Catch ex As Exception
            MsgBox("Error creating Unity:" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            GlobalExceptionHandler(ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "EinstellungenSetzen"

    ''' <summary>
    ''' Lädt alle Argumente, die eventuell Übergeben wurden
    ''' </summary>
    Private Sub LoadArguments()
        ' Element 0 is the executable path; only arguments that contain /xml= or /log= are used.
        Dim strArguments() As String = Environment.GetCommandLineArgs

        Dim XmlPfad As String = String.Empty
        Dim Logfile As String = String.Empty

        For Each Item As String In strArguments
            ' The test is case-sensitive, but the value is lower-cased afterwards. For example,
            ' "/xml=D:\Data\Set.xml" yields "d:\data\set.xml". If an argument is repeated, the
            ' last one wins.
            If Item.Contains("/xml=") Then
                XmlPfad = Replace(Item.ToLower, "/xml=", "", 1, -1, CompareMethod.Binary)
            End If

            If Item.Contains("/log=") Then
                Logfile = Replace(Item.ToLower, "/log=", "", 1, -1, CompareMethod.Binary)
            End If
        Next

        ' The XML path and log file are stored in My.Settings, where later code reads them
        ' (OnStartup for the logger, RunWorkerCompleted and CheckAutoUpdateOn for the XML).
        If String.IsNullOrWhiteSpace(XmlPfad) Then
            ' Without /xml= the settings live under %APPDATA%\SybeTro.
            My.Settings("XMLPath") = Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString, "SybeTro\Einstellungen.xml")
        Else
            ' The path given on the command line replaces the default under the APPDATA folder.
            My.Settings("XMLPath") = XmlPfad
        End If

        If String.IsNullOrWhiteSpace(Logfile) Then
            ' Without /log=, the log file goes to the same APPDATA subfolder as the default XML
            ' file.
            My.Settings("LogFile") = Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString(), "SybeTro\Error.log")
        Else
            My.Settings("LogFile") = Logfile
        End If
    End Sub

    ''' <summary>
    ''' Setzen der Werte für Datenbank usw.
    ''' </summary>
    ''' <remarks>Hier können Werte gesetzt werden, die dann nirgendwo via DIM hinzugefügt werden müssen.
    '''          Ausserdem können Sie später auch wieder via XML festgelegt werden!</remarks>
    Private Sub EinstellungenSetzen(Repository As Repository)
        '##########################  Datenbank ################################
        Repository.Datenbank.MaxPWLenght = 14
        Repository.Datenbank.MasterPW = "<MASTER_PASSWORD>"
        ' The version this build expects; CheckDatabaseVersion compares the stored database
        ' version against it.
        Repository.Datenbank.RequiredDatabaseVersion = Allgemeines.CurrentDatabaseVersion
        Repository.Datenbank.MaxSize = 2000
        ' Connection string fragments for Jet OLEDB: the provider part ends with "Data Source=" so
        ' the path follows, and the password part ends with "Database Password=" so the password
        ' follows.
        Repository.Datenbank.Provider = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source="
        Repository.Datenbank.ProviderPassword = ";Jet OLEDB:Engine Type=5; Jet OLEDB:Database Password="

        ' GetManifestResourceStream returns Nothing when no resource has that exact name; the
        ' streams are kept open in the Repository for later readers.
        Repository.Settings.XmlTableSchemaStream = ResourceAssembly.GetManifestResourceStream("Tables.xml")
        Repository.Settings.XmlMenuSchemaStream = ResourceAssembly.GetManifestResourceStream("MainMenu.xml")
    End Sub

#End Region

#Region "Exception"

    ''' <summary>
    ''' Wraps the unhandled exception, logs it, tells the user and then ends the process with End.
    ''' Errors inside the handler are swallowed, so the handler never throws.
    ''' </summary>
    Public Shared Sub UnexpectedErrorHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Try
            Dim NewEx As Exception = Allgemeines.CreateNewException("UnhandledException", DirectCast(e.ExceptionObject, System.Exception))
            IUContainer.Resolve(Of ILogger)().WriteContent(ExceptionStringBuilder(NewEx))

            Dim message As String = "Unerwarteter Anwendungsfehler: " & vbNewLine &
                                    "Bericht senden?" & vbNewLine &
                                    vbNewLine &
                                    "Bitte kontaktieren Sie den Hersteller"
            MsgBox(message, MsgBoxStyle.Critical, "Error...")

            ' Exits all nested dispatcher loops before End stops the process.
            System.Windows.Threading.Dispatcher.ExitAllFrames()

            End

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Schreibt einen State und eine Meldung in den Error-Log (Text)
    ''' </summary>
    ''' <param name="Ex">Fehlermeldung</param>
    Public Shared Sub GlobalExceptionHandler(ByVal Ex As Exception)
        Try
            ' If the logger cannot be resolved or cannot write, the error is shown in a message
            ' box instead, so logging never throws.
            IUContainer.Resolve(Of ILogger).WriteContent(ExceptionStringBuilder(Ex))
        Catch e As Exception
            MsgBox(e.Message,
                   MsgBoxStyle.Exclamation,
                   "GlobalExceptionHandler")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one log entry: the program version, then the message and a stack trace. The branches
    ''' decide whether the outer or the inner exception's details are used.
    ''' </summary>
    Private Shared Function ExceptionStringBuilder(ex As Exception) As String
        Try
            Dim Message = String.Empty
            Message &= "[Programmversion: " & My.Application.Info.Version.ToString & "]" & vbTab

            If IsNothing(ex.StackTrace) Then
                ' Without an outer stack trace, the inner exception's message and stack trace are
                ' logged instead.
                Message &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & "   [StackTrace] " & ex.InnerException.StackTrace
            ElseIf String.IsNullOrWhiteSpace(ex.StackTrace) Then
                Message &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & "   [StackTrace] " & ex.InnerException.StackTrace
            ElseIf IsNothing(ex.InnerException) Then
                Message &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & "   [StackTrace] " & ex.StackTrace
            ElseIf Not String.IsNullOrWhiteSpace(ex.InnerException.Message) Then
                ' With an outer stack trace and an inner exception that has a non-empty message,
                ' the log holds the outer message, then the inner message and the inner stack
                ' trace. For example, outer "Load failed" with inner "Access denied" logs both
                ' messages and the inner trace.
                Message &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & "   [StackTrace] " & ex.InnerException.StackTrace
            Else
                Message &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & "   [StackTrace] " & ex.StackTrace
            End If

            Return Message
        Catch ex2 As Exception
            ' Any failure while building the entry returns that failure's message, so the caller
            ' always gets a string to log.
            Return ex2.Message
        End Try
    End Function

#End Region

#Region "Unload"

    ''' <summary>
    ''' Serves the window's Closing event, which the view model's CloseApplication raises by closing
    ''' the window. The backup check runs before shutdown.
    ''' </summary>
    Public Sub MainWindowClosing(sender As Object, e As EventArgs)
        Using Einstellungen = IUContainer.Resolve(Of Finanzmanager.Funktionen.Einstellungen)()
            Einstellungen.BackupErstellenCheck()
        End Using

        ' Exits all nested dispatcher loops before Shutdown, which receives the exit code stored
        ' in the Repository during startup.
        System.Windows.Threading.Dispatcher.ExitAllFrames()
        My.Application.Shutdown(IUContainer.Resolve(Of Repository).Settings.ApplicationExitCode)
    End Sub

#End Region

End Class
