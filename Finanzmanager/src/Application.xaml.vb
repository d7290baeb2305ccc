' Boots the WPF finance application. OnStartup builds a Unity container from the config file and
' shows a splash screen. It then registers the shared info and setting objects, loads the language
' and theme, and shows a disabled main window before handing the slower checks to a background
' worker. StartApplication runs the settings, database, version, column and default-user steps in
' order and stops at the first failure, usually after storing an exit code on the shared
' ProgramSetting. When the worker completes, the program either shuts down with that code or reads
' content and enables the window. Unhandled exceptions are logged and shown in an error window,
' and closing the main window backs up the database before shutdown.
Imports Microsoft.Practices.Unity
Imports Caliburn.Micro
Imports Finanzmanager.Repositories
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Services
Imports Finanzmanager.View.Window
Imports ACB.Utillity

Namespace Finanzmanager
''' <summary>
''' The _Application
''' </summary>
Public Class Application
    Inherits System.Windows.Application

#Region "Attribuites"

    ''' <summary>
    ''' Shown in OnStartup before the main window and closed only in RunWorkerCompleted, after the
    ''' background checks have passed.
    ''' </summary>
    Private _SplashScreen As SplashScreen
    ''' <summary>
    ''' Language repository resolved once in OnStartup; later startup steps read localized texts
    ''' from it, such as the default user name and the version error.
    ''' </summary>
    Private _lng As Contracts.Repository.ILngRepository
    ''' <summary>
    ''' Runs StartApplication off the UI thread; declared WithEvents so the Handles clauses below
    ''' bind DoWork and RunWorkerCompleted to it.
    ''' </summary>
    WithEvents _BGW As New System.ComponentModel.BackgroundWorker() With {.WorkerSupportsCancellation = True}

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set to True by LoadArguments when pInstall.xml next to the executable marks a mobile device;
    ''' shared so other code can read it without the container.
    ''' </summary>
    Public Shared Property IsMobileVersion As Boolean = False
    Public Shared ReadOnly Property ApplicationStartupPath As String
        Get
            ' Base directory of the current AppDomain, where LoadArguments looks for pInstall.xml.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property
    ''' <summary>
    ''' Every method here resolves its services from this shared container, including the shared
    ''' exception handler; it stays Nothing until InitializeContainer has returned.
    ''' </summary>
    Public Shared Property IUContainer As IUnityContainer

#End Region

#Region "Start/Close"

    ''' <summary>
    ''' Order matters: exception handlers are hooked first so later failures get reported, the
    ''' container must exist before the splash screen and LoadArguments resolve from it, and
    ''' DatabaseInfo and the language repository must be registered before LoadLanguage and
    ''' SetRepositoryDefault resolve them.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As Windows.StartupEventArgs)
        Try
            AddHandler DispatcherUnhandledException, AddressOf Unhandled_Application_Exceptions
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Unhandled_AppDomain_Exceptions

            EmbeddedDLLs.Init()
            ' Makes WPF elements format bindings with the current culture instead of the default
            ' Language value; it has to run before any element is created.
            System.Windows.FrameworkElement.LanguageProperty.OverrideMetadata(
                GetType(Windows.FrameworkElement),
                New Windows.FrameworkPropertyMetadata(
                    System.Windows.Markup.XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)))

            IUContainer = InitializeContainer()
            ' InitializeContainer shows its own message and returns Nothing on failure; throwing
            ' here sends control to the Catch, which ends the application.
            If IsNothing(IUContainer) Then Throw New Exception("Container is empty!")

            _SplashScreen = IUContainer.Resolve(Of SplashScreen)()
            _SplashScreen.Show()

            ' Runs after the container exists because it may resolve IXml and register the Logger;
            ' it fixes My.Settings.XMLPath before any settings are read.
            LoadArguments()

            ' RegisterInstance makes each object a singleton, so every later Resolve gets the same
            ' ProgramInfo, ProgramSetting and DatabaseInfo; this is how the startup steps share
            ' the exit code and the database data.
            IUContainer.RegisterInstance(New ProgramInfo)
            IUContainer.RegisterInstance(New ProgramSetting)
            IUContainer.RegisterInstance(New DatabaseInfo)
            IUContainer.RegisterInstance(Of Contracts.Repository.ILngRepository)(New Repositories.Language)

            _lng = IUContainer.Resolve(Of Contracts.Repository.ILngRepository)()

            ' Startup continues whether or not the read succeeds; a failure only shows a message
            ' box.
            LoadLanguage()
            ' Must come before any database step, because it fills DatabaseInfo with the required
            ' version and provider strings those steps use.
            SetRepositoryDefault()

            Using Settings As Controller.ProgramSetting = IUContainer.Resolve(Of Controller.ProgramSetting)()
                ' The theme dictionaries are loaded before the main window is resolved, so their
                ' resources exist when the window is built.
                Classes.Functions.Themes.LoadDictionaries(Settings.GetThemeKey())
            End Using

            MainWindow = IUContainer.Resolve(Of View.Window.MainWindow)()
            AddHandler MainWindow.Closing, AddressOf MainWindowClosing

            ' The "Name" override supplies the product name to the view model constructor
            ' parameter of that name.
            Dim pMainWindow = IUContainer.Resolve(Of ViewModel.Window.MainWindow)(
                New ParameterOverrides From {{"Name", My.Application.Info.ProductName}})

            ' CloseApplication only closes the window, so every exit triggered by the view model
            ' goes through MainWindowClosing.
            AddHandler pMainWindow.CloseApplication, Sub() MainWindow.Close()

            MainWindow.DataContext = pMainWindow
            ' The window is visible but takes no input until RunWorkerCompleted re-enables hit
            ' testing after the checks.
            MainWindow.IsHitTestVisible = False
            MainWindow = MainWindow
            MainWindow.Show()
            ' Brings the splash screen back in front of the main window that was just shown.
            _SplashScreen.Activate()

            ' OnStartup returns while StartApplication runs on a worker thread.
            _BGW.RunWorkerAsync()

        Catch ex As Exception
            ' Exit code 1 marks a failed startup; the error is then logged and shown to the user.
            System.Windows.Application.Current.Shutdown(1)
            GlobalExceptionHandler(CreateNewException("Function [OnStartup]", ex))
            MsgBox("Error loading Application!" + vbNewLine + ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadBgw_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles _BGW.DoWork
        ' The Boolean from StartApplication travels through e.Result to RunWorkerCompleted.
        e.Result = StartApplication()
    End Sub

    ''' <summary>
    ''' Raised on the UI thread because the worker was started there, so windows can be closed
    ''' directly.
    ''' </summary>
    Private Sub LoadBgw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _BGW.RunWorkerCompleted
        If Not CBool(e.Result) Then
            ' Uses the code stored by the failing step; steps that fail without setting a code
            ' leave ProgramSetting's current value in place.
            System.Windows.Application.Current.Shutdown(IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode)
            Exit Sub
        End If

        ' Content is read only after the database and user checks have passed, using the
        ' ContentReader instance registered in InitializeContainer.
        IUContainer.Resolve(Of Controller.ContentReader).ReadAll()

        ' Keeps the splash screen up half a second longer, blocking the UI thread for that time.
        System.Threading.Thread.Sleep(500)
        _SplashScreen.Close()
        MainWindow.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Starts the application.
    ''' </summary>
    Public Function StartApplication() As Boolean
        IUContainer.Resolve(Of ProgramInfo).IsApplicationOnStartup = True

        ' Steps run in order and stop at the first failure. Settings supply the database path and
        ' password, the version is upgraded before columns are checked, and the default user is
        ' loaded last. Codes set along the way: 1002 or 1001 for settings, 10 for the password,
        ' 130 for a failed update and 120 for user creation.
        If Not LoadSettings() Then Return False
        If Not CheckDatabase() Then Return False
        If Not CheckDatabaseVersion() Then Return False
        If Not CheckDatabaseColums() Then Return False
        If Not LoadDefaultUser() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Reads the language file selected in the program settings; the failure message is written in
    ''' two languages because no translation is loaded yet.
    ''' </summary>
    Private Function LoadLanguage() As Boolean
        Dim Language As Controller.ReadLanguageFile = IUContainer.Resolve(Of Controller.ReadLanguageFile)()
        If Not Language.Read(Language.File, IUContainer.Resolve(Of Controller.ProgramSetting)().GetLanguage()) Then
            MsgBox("Fehler beim Laden der Sprachdatei." + vbNewLine + "Error while loading language file.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads all setting from XML.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Using ApplicationSetting As Controller.ProgramSetting = IUContainer.Resolve(Of Controller.ProgramSetting)()
            ' The XML content check runs first; if it fails, the common settings are never read.
            If Not IUContainer.Resolve(Of Controller.SettingsXml)().XmlContentCheck() Then
                IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode = 1002
                Return False
            End If
            If Not ApplicationSetting.ReadCommonSettings() Then
                IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode = 1001
                Return False
            End If
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Checks the database.
    ''' </summary>
    Private Function CheckDatabase() As Boolean
        Dim DB As Controller.Database.General.Database = IUContainer.Resolve(Of Controller.Database.General.Database)()

        ' A failed password check stores exit code 10; a failed table check returns False without
        ' storing a code.
        If Not DB.CheckPassword Then
            IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode = 10
            Return False
        End If
        If Not IUContainer.Resolve(Of Controller.Database.Tables.Tables).CheckTables Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Fills ProgramInfo.ProgramUser from the database and creates a default user when the list is
    ''' empty. It then takes the user returned by GetUserInformation("", 0). A user without a
    ''' password becomes CurrentUser; otherwise LoadUser is tried with an empty password, and the
    ''' block button is disabled if that fails. Only a failed creation or a missing default user
    ''' return False.
    ''' </summary>
    Private Function LoadDefaultUser() As Boolean
        Using MultiUser As Controller.MultiUser = IUContainer.Resolve(Of Controller.MultiUser)()
            Using ProgramInfos As ProgramInfo = IUContainer.Resolve(Of ProgramInfo)()
                ' Cleared first so the list never holds entries twice when it is filled.
                ProgramInfos.ProgramUser.Clear()
                MultiUser.GetAllUser().ForEach(Sub(lUser) ProgramInfos.ProgramUser.Add(lUser))
                If ProgramInfos.ProgramUser.Count <= 0 Then
                    ' The name comes from the language file with "Standard" as fallback; the empty
                    ' password lets this user be selected automatically below.
                    If Not MultiUser.CreateNewUser(New Model.User With {.isDefault = True, .Name = _lng.GetValue("Global", "DefaultUserName", "Standard"), .Password = String.Empty}) Then
                        IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode = 120
                        Return False
                    End If
                End If
                Dim lDefaultUser = MultiUser.GetUserInformation("", 0)
                If IsNothing(lDefaultUser) Then
                    Return False
                End If
                ' Refilled so the list also contains a user created just above.
                ProgramInfos.ProgramUser.Clear()
                MultiUser.GetAllUser().ForEach(Sub(lUser) ProgramInfos.ProgramUser.Add(lUser))
                If String.IsNullOrWhiteSpace(lDefaultUser.Password) Then
                    ProgramInfos.CurrentUser = lDefaultUser
                ElseIf Not MultiUser.LoadUser(lDefaultUser, "") Then
                    ProgramInfos.IsBlockButtonEnabled = False
                End If
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Checks the database version.
    ''' </summary>
    Private Function CheckDatabaseVersion() As Boolean
        Dim DBUpdater As Contracts.Database.IDatabaseUpdater = IUContainer.Resolve(Of Contracts.Database.IDatabaseUpdater)()
        Dim DBChecker As Contracts.Database.IDatabase = IUContainer.Resolve(Of Contracts.Database.IDatabase)()
        Using dbInfo As DatabaseInfo = IUContainer.Resolve(Of DatabaseInfo)()

            ' Reads the stored database version with the password and path kept in DatabaseInfo.
            dbInfo.DatabaseInfos = DBChecker.GetDatabaseInfos(dbInfo.Password, dbInfo.FullPath)
            'Wenn die Version der Datenbank neuer ist als das Programm -> Error
            If dbInfo.DatabaseInfos.Version > dbInfo.RequiredDatabaseVersion Then
                ' The newer-version case returns False without storing an exit code.
                MsgBox(_lng.GetValue("Application", "HigherVersionError",
                                     "Die Datenbankversion ist höher, als die von dieser Version von FinanzmanagerV8 unterstützte."),
                                  MsgBoxStyle.Exclamation)
                Return False
            ElseIf dbInfo.DatabaseInfos.Version <> dbInfo.RequiredDatabaseVersion Then
                Dim TmpDBPath As String = String.Empty
                Try
                    TmpDBPath = Funktionen.Allgemeines.CreateTmpDB(dbInfo.FullPath)
                    With dbInfo
                        ' The updater's result is returned, but the Finally block still runs
                        ' first.
                        Return DBUpdater.CheckDatabase(.RequiredDatabaseVersion, .FullPath, .Password, .Connection)
                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                    GlobalExceptionHandler(ex)
                    ' On an exception, exit code 130 is stored and the temporary copy is written
                    ' back over the database file.
                    IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode = 130
                    Funktionen.Allgemeines.RestoreTmpDB(TmpDBPath, dbInfo.FullPath)
                    Return False
                Finally
                    ' The copy is deleted after both success and restore; a failed delete is only
                    ' logged.
                    If IO.File.Exists(TmpDBPath) Then
                        Try
                            FileSystem.Kill(TmpDBPath)
                        Catch ex As Exception
                            GlobalExceptionHandler(New Exception("Datenbankbackup konnte nicht gelöscht werden!", ex))
                        End Try
                    End If
                    ' Re-reading keeps DatabaseInfos in line with the file as it is after the
                    ' update or restore.
                    dbInfo.DatabaseInfos = DBChecker.GetDatabaseInfos(dbInfo.Password, dbInfo.FullPath)
                End Try
            End If
            ' Reached when the stored version already equals the required one.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' The column check is delegated to IDatabaseChecker with the connection held in DatabaseInfo;
    ''' no exit code is stored on failure.
    ''' </summary>
    Private Function CheckDatabaseColums() As Boolean
        Dim DBChecker As Contracts.Database.IDatabaseChecker = IUContainer.Resolve(Of Contracts.Database.IDatabaseChecker)()
        With IUContainer.Resolve(Of DatabaseInfo)()
            Return DBChecker.CheckDatabase(.Connection)
        End With
    End Function

    '''<summary>
    ''' Initializes the container.
    '''</summary>
    Private Function InitializeContainer() As IUnityContainer
        Try
            Dim Container As New UnityContainer()

            ' Beispiel aus der Config-Datei lesen und im Unity-Container registrieren. 
            Dim section As Microsoft.Practices.Unity.Configuration.UnityConfigurationSection
            section = CType(System.Configuration.ConfigurationManager.GetSection("unity"), Microsoft.Practices.Unity.Configuration.UnityConfigurationSection)
            ' All registrations come from the "unity" section of the application configuration
            ' file.
            Microsoft.Practices.Unity.Configuration.UnityConfigurationSection.CurrentSection.Configure(Container)


            ' Singelton
            Container.RegisterInstance(Of Controller.ContentReader)(Container.Resolve(Of Controller.ContentReader)())
            ' The container already holds the ContentReader instance resolved just above, so
            ' RunWorkerCompleted reads with that same object.
            Return Container
        Catch ex As Exception
            MsgBox("Error creating Unity:" + vbNewLine + ex.Message, MsgBoxStyle.Critical)
            GlobalExceptionHandler(ex)
            ' Nothing here makes OnStartup throw and shut down with code 1.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scans the command line for /xml= and /log= to choose the settings file and to turn on debug
    ''' logging.
    ''' </summary>
    Private Sub LoadArguments()
        Dim xmlPath As String = String.Empty
        Dim logPath As String = String.Empty

        Dim arg As String = Nothing
        Dim args() As String = Environment.GetCommandLineArgs
        For Each arg In args
            ' The path is taken from the lower-cased argument with the switch removed, e.g.
            ' "/xml=D:\Data\Set.xml" becomes "d:\data\set.xml".
            If arg.Contains("/xml=") Then xmlPath = Replace(arg.ToLower, "/xml=", "")
            If arg.Contains("/log=") Then logPath = Replace(arg.ToLower, "/log=", "")
        Next

        ' Without /xml=, a pInstall.xml beside the executable whose MobileDevice value is true
        ' becomes the settings file and switches on the mobile version; read errors are ignored.
        If String.IsNullOrWhiteSpace(xmlPath) Then
            Dim InstallXml As String = IO.Path.Combine(ApplicationStartupPath, "pInstall.xml")
            If IO.File.Exists(InstallXml) Then
                Try
                    If IO.File.Exists(InstallXml) AndAlso CBool(IUContainer.Resolve(Of Contracts.Xml.IXml)() _
                           .ReadValue(InstallXml, "Finanzmanager/Settings/MobileDevice", "Value")) Then
                        My.Settings.XMLPath = InstallXml
                        IsMobileVersion = True
                    End If
                Catch ex As Exception

                End Try
            End If
        Else
            ' A path from /xml= replaces the stored setting.
            My.Settings.XMLPath = xmlPath
        End If

        ' Final fallback: a settings file below the user's APPDATA folder, used only when no path
        ' was stored or given.
        If String.IsNullOrWhiteSpace(My.Settings.XMLPath) Then My.Settings.XMLPath =
            System.IO.Path.Combine(System.Environment.GetEnvironmentVariable("APPDATA").ToString, "SybeTro\Einstellungen.xml")

        ' Registers the Logger with debug level and the given log path for all later resolves;
        ' without /log= the registration from the configuration stays in effect.
        If Not String.IsNullOrWhiteSpace(logPath) Then _
            IUContainer.RegisterType(Of Logging.Logger)(New InjectionMember() {New InjectionConstructor(Logging.Logger.ELogLevel.Debug, "5", logPath)})
    End Sub

    ''' <summary>
    ''' Sets the repository default.
    ''' </summary>
    Private Sub SetRepositoryDefault()
        ' Fills the shared DatabaseInfo with the constants the database steps read, among them the
        ' required version compared in CheckDatabaseVersion.
        With IUContainer.Resolve(Of DatabaseInfo)()
            .MaxPWLenght = 14
            .MasterPW = "<MASTER_PASSWORD>"
            .RequiredDatabaseVersion = CurrentDatabaseVersion
            .MaxSize = 2000
            ' These two parts form a Jet OLE DB 4.0 connection string; each ends where the file
            ' path or the database password follows.
            .Provider = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source="
            .ProviderPassword = ";Jet OLEDB:Engine Type=5; Jet OLEDB:Database Password="
        End With

        ' The embedded table schema is passed on as a stream through the shared ProgramSetting.
        IUContainer.Resolve(Of ProgramSetting).XmlTableSchemaStream = ResourceAssembly.GetManifestResourceStream("Finanzmanager.Tables.xml")
    End Sub

#End Region

#Region "UnHandellExeption"

    ''' <summary>
    ''' Handles the unhandled exceptions.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="Exception" /> instance containing the event data.</param>
    Private Sub UnhandledExceptionHandler(sender As Object, e As System.Exception)
        ' Runs synchronously on the UI dispatcher: it logs the error, shows the modal error
        ' window, then ends the process. If this handling itself fails, only a plain message box
        ' is shown.
        Try
            Current.Dispatcher.Invoke(Sub()
                                          Dim ex As Exception = CreateNewException("UnhandledException", e)
                                          Using L As Logging.Logger = IUContainer.Resolve(Of Logging.Logger)()
                                              L.WriteLog("UnhandledExceptionHandler", ex, sender, Logging.Logger.ELogLevel.Fehler)

                                              Using wErrorWindow = IUContainer.Resolve(Of ViewModel.Window.ErrorWindow)(
                                                  New ParameterOverrides _
                                                      From {{"Title", "Anwendungsfehler"}, {"Excetion", e}} _
                                                  )
                                                  IUContainer.Resolve(Of Classes.Helper.View.WindowController).ShowDialog(
                                                      wErrorWindow, Nothing)
                                              End Using

                                          End Using

                                          ' ExitAllFrames leaves nested dispatcher loops, and End
                                          ' then stops the process at once, so MainWindowClosing
                                          ' and its backup do not run.
                                          Dispatcher.ExitAllFrames()
                                          End
                                      End Sub)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "UnhandledExceptionHandler")
        End Try
    End Sub

    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="Windows.Threading.DispatcherUnhandledExceptionEventArgs" /> instance containing the event data.</param>
    Private Sub Unhandled_Application_Exceptions(sender As Object,
                                                 e As Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        UnhandledExceptionHandler(sender, e.Exception)
        ' Marking the exception handled stops WPF's default crash handling, although the handler
        ' above ends the process anyway.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Unhandleds the AppDomain_ exceptions.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="UnhandledExceptionEventArgs" /> instance containing the event data.</param>
    Private Sub Unhandled_AppDomain_Exceptions(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' AppDomain exceptions can come from any thread, and the handler marshals to the
        ' dispatcher itself; TryCast yields Nothing when the thrown object is not an Exception.
        UnhandledExceptionHandler(sender, TryCast(e.ExceptionObject, Exception))
    End Sub


    ''' <summary>
    ''' Logs the error and shows the error window without ending the program. Called from another
    ''' thread, such as the background worker in CheckDatabaseVersion, it queues itself on the
    ''' dispatcher with BeginInvoke and returns at once.
    ''' </summary>
    Public Shared Sub GlobalExceptionHandler(Ex As Exception)
        Try
            If Current.Dispatcher.Thread.Equals(System.Threading.Thread.CurrentThread) Then
                Using L As Logging.Logger = IUContainer.Resolve(Of Logging.Logger)()
                    L.WriteLog("UnhandledExceptionHandler", Ex, Nothing, Logging.Logger.ELogLevel.Fehler)

                    Using ErrorWindow As ViewModel.Window.ErrorWindow =
                        IUContainer.Resolve(Of ViewModel.Window.ErrorWindow)(
                            New ParameterOverrides From {{"Title", "Anwendungsfehler"}, {"Excetion", Ex}})
                        IUContainer.Resolve(Of Classes.Helper.View.WindowController).ShowDialog(ErrorWindow, Nothing)
                    End Using
                End Using
            Else
                Application.Current.Dispatcher.BeginInvoke(Sub() GlobalExceptionHandler(Ex))
            End If
        Catch ex2 As Exception
            MsgBox(ex2.Message, MsgBoxStyle.Exclamation, "GlobalExceptionHandler")
        End Try
    End Sub

    ''' <summary>
    ''' Builds report text: system information, program version, message and stack trace. The inner
    ''' exception's message and trace are used when the stack trace is empty, or when an inner
    ''' exception has a non-empty message; otherwise the outer trace is used.
    ''' </summary>
    Private Shared Function ExceptionStringBuilder(ex As Exception) As String
        Try
            Dim output As String = String.Empty
            Try
                'get appversion and computer info
                output += "Systeminformationen" & vbNewLine
                output &= "OSFullName: " + My.Computer.Info.OSFullName + vbNewLine
                output &= "OSVersion: " + My.Computer.Info.OSVersion + vbNewLine
                output &= "OSPlatform: " + My.Computer.Info.OSPlatform + vbNewLine
                output &= "InstalledUICulture: " + My.Computer.Info.InstalledUICulture.Name + vbNewLine
            Catch ex2 As Exception
                ' If the computer information cannot be read, a note is added instead of aborting
                ' the report.
                output &= "Computerinformationen konnten nicht geladen werden! " & ex2.Message
            End Try

            output &= "[Programmversion: " & My.Application.Info.Version.ToString & "]" & vbTab
            If IsNothing(ex.StackTrace) Then
                output &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine _
                          & "   [StackTrace] " & ex.InnerException.StackTrace
            Else
                If String.IsNullOrWhiteSpace(ex.StackTrace) Then
                    output &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message & _
                              vbNewLine _
                              & "   [StackTrace] " & ex.InnerException.StackTrace
                ElseIf IsNothing(ex.InnerException) Then
                    output &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine _
                              & "   [StackTrace] " & ex.StackTrace
                Else
                    If Not String.IsNullOrWhiteSpace(ex.InnerException.Message) Then
                        output &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine & ex.InnerException.Message &
                                  vbNewLine _
                                  & "   [StackTrace] " & ex.InnerException.StackTrace
                    Else
                        output &= "[Fehlermeldung] " & vbTab & ex.Message & vbNewLine _
                                  & "   [StackTrace] " & ex.StackTrace
                    End If
                End If
            End If

            Return output
        Catch ex2 As Exception
            ' If building the text fails, that failure's message is returned as the whole report.
            Return ex2.Message
        End Try
    End Function

    ''' <summary>
    ''' Handles the window's Closing event, which the view model's CloseApplication raises by
    ''' closing the window. The database is backed up before exit. If the backup throws, the message
    ''' is shown and the program still shuts down.
    ''' </summary>
    Public Sub MainWindowClosing(sender As Object, e As EventArgs)
        Try
            Using DBFile As Controller.DatabaseFile = IUContainer.Resolve(Of Controller.DatabaseFile)()
                DBFile.CreateBackup(False)
                ShutdownApplication()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ShutdownApplication()
        End Try
    End Sub

    ''' <summary>
    ''' Shutdown has to run on the dispatcher thread, so calls from other threads re-enter through
    ''' Invoke. The exit code comes from the shared ProgramSetting, so a code stored during startup
    ''' is returned to the system.
    ''' </summary>
    Private Sub ShutdownApplication()
        If My.Application.Dispatcher.CheckAccess() Then
            My.Application.Shutdown(IUContainer.Resolve(Of ProgramSetting).ApplicationExitCode)
        Else
            My.Application.Dispatcher.Invoke(Sub() ShutdownApplication())
        End If
    End Sub

#End Region

End Class
End Namespace
