/*
 * Starts, runs and closes the desktop application, with the static Unity container IUContainer as
 * the state that every step reads and writes. OnStartup hooks the global exception handlers,
 * builds the container, stops if an older instance keeps running, reads arguments, language and
 * settings, and shows the main window with input blocked. It then starts a BackgroundWorker:
 * BGW_DoWork checks the database settings, the file, its version and the default user, and
 * BGW_RunWorkerCompleted either shuts down with the exit code stored in ProgramSetting or reads
 * all content and unblocks the window. Closing the window starts a database backup on a task, and
 * ShutdownApplication ends the program once the backup reports back.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Classes.Services;
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Controller;
using Finanzmanager.Controller.Database.General;
using Finanzmanager.Controller.Database.Tables;
using Finanzmanager.CustomTypes;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using Finanzmanager.Utilities.Logging;
using Finanzmanager.ViewModel.Usercontrol.Workspace;
using Finanzmanager.ViewModel.Window;
using Finanzmanager.WebUpdater;
using Microsoft.Practices.Unity;
using Microsoft.Practices.Unity.Configuration;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Threading;
using EventArgs = System.EventArgs;
using Functions = Finanzmanager.Classes.Functions;
using License = Finanzmanager.Classes.Services.License;
using ProgramSetting = Finanzmanager.Repositories.ProgramSetting;
using Views = Finanzmanager.View.Usercontrol.Workspace;

namespace Finanzmanager
{
    /// <summary>
    /// Interaktionslogik für "App.xaml"
    /// </summary>
    public partial class App
    {
        #region Fields

        /// <summary>
        /// Resolved in OnStartup right after the language repository is registered;
        /// LoadDefaultUser, CheckDatabaseVersion and MainWindowClosing read texts through it, so
        /// they rely on OnStartup having set it first.
        /// </summary>
        private ILngRepository _lng;
        /// <summary>
        /// Shown by MainWindowClosing while the closing backup runs; the program then ends through
        /// ShutdownApplication.
        /// </summary>
        private View.Window.BusyIndicator _BackupBusyIndicator;

        #endregion

        #region Properties

        /// <summary>
        /// Runs the database checks of start-up away from the UI thread; wired in the constructor
        /// and started once, at the end of OnStartup.
        /// </summary>
        private BackgroundWorker BGW { get; set; }
        

        /// <summary>
        /// Set to true only by LoadArguments, when no /xml= argument is given and a pInstall.xml
        /// beside the executable marks a mobile device.
        /// </summary>
        public static bool IsMobileVersion { get; set; }

        /// <summary>
        /// Base directory of the app domain; LoadArguments looks for pInstall.xml there and
        /// HasValidPremiumLicense looks for license.xml.
        /// </summary>
        public static string ApplicationStartupPath => AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// Null until OnStartup assigns the result of InitializeContainer; all later resolves,
        /// including those in the static message and exception helpers, go through it.
        /// </summary>
        public static IUnityContainer IUContainer { get; set; }
        public static AssemblyName AppAssemblyName
        {
            get
            {
                // Read anew on each access; its Name drives the duplicate-process check and its
                // Version is handed to the updater in CheckDatabaseVersion.
                return System.Reflection.Assembly.GetExecutingAssembly().GetName();
            }
        }
        /// <summary>
        /// Passed as the "name" constructor parameter when the main window view model is resolved.
        /// </summary>
        public static string ProductName => "FinanzmanagerV8";

        #endregion

        #region Constructor

        /// <summary>
        /// Only wires the worker's events; nothing runs until OnStartup calls RunWorkerAsync.
        /// </summary>
        public App()
        {
            this.BGW = new BackgroundWorker();
            this.BGW.WorkerSupportsCancellation = true;
            this.BGW.DoWork += BGW_DoWork;
            this.BGW.RunWorkerCompleted += BGW_RunWorkerCompleted;
        }
        #endregion

        protected override void OnStartup(StartupEventArgs e)
        {
            try
            {
                // Both handlers are hooked before anything else, so a failure in any later step of
                // start-up reaches UnhandledExceptionHandler if it escapes the catch below.
                DispatcherUnhandledException += Unhandled_Application_Exceptions;
                AppDomain.CurrentDomain.UnhandledException += Unhandled_AppDomain_Exceptions;
                // Sets the default Language of every FrameworkElement to the current culture's
                // tag, so WPF bindings format dates and numbers by the user's culture rather than
                // the WPF default.
                FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement), new FrameworkPropertyMetadata(XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)));
                // InitializeContainer returns null after showing its own message; the throw below
                // sends that case to the catch, which shuts down with ApplicationError.
                IUContainer = InitializeContainer();
                if (IUContainer == null)
                    throw new Exception("Container is empty!");

                DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = "Office2013LightGray";
                
                // When another process with the same name exists, start-up waits up to about 300
                // ms, polling every 200 ms, for it to exit; if it still runs then, this one ends.
                Process[] myProcess = Process.GetProcessesByName(AppAssemblyName.Name);
                if (myProcess.Count() > 1)
                {
                    DateTime exitTime = DateTime.Now.AddMilliseconds(300);
                    while (myProcess.Count() > 1)
                    {
                        if (exitTime <= DateTime.Now)
                        {
                            ShowMsgBox(string.Format("There is already a '{0}' process running on this machine!", AppAssemblyName.Name), MessageBoxButton.OK, MessageBoxImage.Warning);
                            // Environment.Exit ends the process at once with code 12, without
                            // going through Application.Shutdown.
                            Environment.Exit(12);
                        }
                            
                        Thread.Sleep(200);
                        myProcess = Process.GetProcessesByName(AppAssemblyName.Name);
                    }
                }

                // The splash stays up until BGW_RunWorkerCompleted or a catch block hides it;
                // ShowMsgBox also closes it before any message appears.
                DevExpress.Xpf.Core.DXSplashScreen.Show<View.Window.SplashScreen>();
                // Needs the container, since it resolves IXml and Controller.ProgramSetting, and
                // must run before LoadSettings so the settings file path is already known.
                LoadArguments();

                // RegisterInstance makes each of these a single shared object for every later
                // resolve, so all start-up steps see the same ProgramInfo, ProgramSetting and
                // language repository.
                IUContainer.RegisterInstance(new ProgramInfo());
                IUContainer.RegisterInstance(new ProgramSetting());
                IUContainer.RegisterInstance<ILngRepository>(new Repositories.Language());

                // Each JournalInfo event of Main is forwarded to MetaDatabase.UpdateJournal;
                // MetaDatabase was registered as a single instance in InitializeContainer, so all
                // journal entries go to that one object.
                IUContainer.Resolve<Main>().JournalInfo += (m, t) => { IUContainer.Resolve<MetaDatabase>().UpdateJournal(m, t); };

                // Stays true while the worker checks the database; BGW_RunWorkerCompleted resets
                // it after a successful start.
                IUContainer.Resolve<ProgramInfo>().IsApplicationOnStartup = true;
                _lng = IUContainer.Resolve<ILngRepository>();
                // The language file is read here, before any GetValue call below.
                IUContainer.Resolve<ReadLanguageFile>().Read();
                
                // Its bool result is not used here; on failure it stores a non-zero
                // ApplicationExitCode, and BGW_DoWork cancels start-up when it finds that code.
                LoadSettings();

                // The resource name has to match the embedded schema file's namespace path
                // exactly, or the stream is null.
                IUContainer.Resolve<ProgramSetting>().XmlTableSchemaStream = Application.ResourceAssembly.GetManifestResourceStream("Finanzmanager.Resources.Schemata.Tables.xml");
                Functions.Common.SplitBookingCategoryLabel = IUContainer.Resolve<ILngRepository>().GetValue("Global", "SplitBookingCategoryLabel", "Splittbuchung");
                // Maps the booking kinds Revenue and Expenditure to their display texts in the
                // shared ProgramInfo.
                IUContainer.Resolve<ProgramInfo>().TranslatedBookingKinds.Add(Model.Booking.Revenue, IUContainer.Resolve<ILngRepository>().GetValue("Global", "RevenueItem", "Einnahme"));
                IUContainer.Resolve<ProgramInfo>().TranslatedBookingKinds.Add(Model.Booking.Expenditure, IUContainer.Resolve<ILngRepository>().GetValue("Global", "ExpenditureItem", "Ausgabe"));

                // The Closing handler is hooked before the window is shown, so every way of
                // closing the window runs the backup path.
                this.MainWindow = IUContainer.Resolve<View.Window.MainWindow>();
                this.MainWindow.Closing += MainWindowClosing;
                
                // The licence state is stored before the views are pre-rendered and the main view
                // model is built.
                IUContainer.Resolve<ProgramSetting>().HasValidLicense = HasValidPremiumLicense();

                // Must come after MainWindow is assigned, since pre-rendering looks up
                // PreRenderGrid inside it.
                PreRenderLargeViews();

                MainWindow.Height = IUContainer.Resolve<ProgramSetting>().WindowSizeH;
                MainWindow.Width = IUContainer.Resolve<ProgramSetting>().WindowSizeW;

                // The override key "name" must match the constructor parameter name of the view
                // model, or Unity will not apply it.
                var lMainWindowViewModel = IUContainer.Resolve<ViewModel.Window.MainWindow>(new ResolverOverride[] { new ParameterOverrides { { "name", ProductName } } });
                // The view model's close request goes through the same backup and shutdown path as
                // closing the window.
                lMainWindowViewModel.CloseApplication += MainWindowClosing;
                
                MainWindow.DataContext = lMainWindowViewModel;
                // Blocks mouse input while the worker checks the database; BGW_RunWorkerCompleted
                // sets it back to true only after a successful start.
                MainWindow.IsHitTestVisible = false;

                MainWindow.Show();
                // DoWork runs on a pool thread; RunWorkerCompleted is raised on the UI thread that
                // started the worker, where it may touch MainWindow.
                this.BGW.RunWorkerAsync();
            }
            catch (Exception Ex)
            {
                // Shows the message, logs without an extra error window, closes the splash and
                // ends with ApplicationError.
                ShowMsgBox(Ex, "Error loading Application!");
                GlobalExceptionHandler(Functions.Common.CreateNewException("Function [OnStartup]", Ex), false);
                HideDxSplashScreen();

                Current.Shutdown((int)ExitCodes.ExitCode.ApplicationError);
            }
        }

        /// <summary>
        /// Runs the checks in a fixed order, each depending on the previous one; any failure sets
        /// e.Cancel (and mostly e.Result false) and returns, so BGW_RunWorkerCompleted shuts down
        /// with the stored exit code.
        /// </summary>
        public void BGW_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // The splash loses topmost state, so dialogs raised by the checks below can appear
                // above it.
                DevExpress.Xpf.Core.DXSplashScreen.CallSplashScreenMethod<View.Window.SplashScreen>((View.Window.SplashScreen lSplashScreen) =>
                {
                    lSplashScreen.ChangeTopMostState(false);
                });

                // A non-zero code here comes from LoadSettings (XmlContentCheck or
                // DatabaseSettings), which ran on the UI thread before the worker started.
                if (IUContainer.Resolve<ProgramSetting>().ApplicationExitCode != 0)
                {
                    e.Cancel = true;
                    return;
                }

                if (!IUContainer.Resolve<Controller.ProgramSetting>().CheckDatabaseSettings())
                {
                    IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.DatabaseSettings;
                    e.Result = false;
                    e.Cancel = true;
                    return;
                }

                // Throws for a missing file or a wrong extension; such throws land in the catch
                // below and give ApplicationError.
                if (!CheckDatabase())
                {
                    e.Result = false;
                    e.Cancel = true;
                    return;
                }

                // Runs after CheckDatabase, so the password and tables have already been verified
                // when the version is read.
                if (!CheckDatabaseVersion())
                {
                    e.Result = false;
                    e.Cancel = true;
                    return;
                }

                if (!LoadDefaultUser())
                {
                    e.Result = false;
                    e.Cancel = true;
                    return;
                }

                // Temporary files are cleaned only after every check has passed.
                TempFile.CleanUp();

                e.Result = true;
            }
            catch (Exception Ex)
            {
                // The exception is shown and logged here; e.Cancel still makes the completed
                // handler shut down with ApplicationError.
                ShowMsgBox(Ex, "Error loading Application!");
                GlobalExceptionHandler(Functions.Common.CreateNewException("Function [BGW_DoWork]", Ex), false);
                IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.ApplicationError;
                e.Result = Ex;
                e.Cancel = true;
            }
        }

        public void BGW_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Runs on the UI thread; the splash is closed first whatever the outcome.
            HideDxSplashScreen();

            // A cancelled worker and a false or non-boolean Result both end the program. An
            // exception in BGW_DoWork is shown and logged there and also lands here, because
            // e.Cancel is set alongside it.
            if (e.Cancelled || !Convert.ToBoolean(e.Result))
            {
                // e.Cancelled is tested before e.Result because the || stops there, and reading
                // Result of a cancelled run would throw; a non-boolean Result such as an Exception
                // also ends the program.
                Current.Shutdown((int)IUContainer.Resolve<ProgramSetting>().ApplicationExitCode);
                return;
            }

            // All content is read and the settings XML backed up only after a fully successful
            // start.
            IUContainer.Resolve<ContentReader>().ReadAll();
            IUContainer.Resolve<SettingsXml>().CreateBackup();

            // Start-up ends here: the views show the data read and the window takes input.
            IUContainer.Resolve<ProgramInfo>().IsApplicationOnStartup = false;
            // The start page skipped its figures during the read above (start flag still set), so
            // the views are told again that the data is there.
            IUContainer.Resolve<ProgramInfo>().ReportThatRepositoryIsUpdated();
            MainWindow.IsHitTestVisible = true;
        }

        #region Private Methods

        /// <summary>
        /// Checks the settings XML content first and then reads the common settings; each failure
        /// stores its own exit code (XmlContentCheck or DatabaseSettings) for BGW_DoWork to pick
        /// up.
        /// </summary>
        private bool LoadSettings()
        {
            using (Controller.ProgramSetting lPSController = IUContainer.Resolve<Controller.ProgramSetting>())
            {
                if (!IUContainer.Resolve<SettingsXml>().XmlContentCheck())
                {
                    IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.XmlContentCheck;
                    return false;
                }

                if (!lPSController.ReadCommonSettings())
                {
                    IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.DatabaseSettings;
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// Accepts only an existing file whose extension is .db3 in any case, e.g. "data.DB3"
        /// passes while "data.sqlite" throws NotSupportedException. A wrong password returns false
        /// with DatabasePassword; otherwise the result is that of CheckTables.
        /// </summary>
        private bool CheckDatabase()
        {
            FileInfo lFile = new FileInfo(IUContainer.Resolve<DatabaseInfo>().File);

            if (lFile == null || !File.Exists(lFile.FullName))
                throw new Exception("Database file not found!");

            if (!lFile.Extension.Equals(".db3", StringComparison.CurrentCultureIgnoreCase))
                throw new NotSupportedException("This database type isn't supported!");

            if (!IUContainer.Resolve<Controller.Database.General.Database>().CheckPassword())
            {
                IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.DatabasePassword; ;
                return false;
            }

            return IUContainer.Resolve<Controller.Database.Tables.Tables>().CheckTables();
        }

        /// <summary>
        /// When no user exists, a default user with an empty password is created first. A user with
        /// a password goes through LoadUser, and a failure there only disables the block button and
        /// still returns true; a user without a password becomes CurrentUser directly.
        /// </summary>
        private bool LoadDefaultUser()
        {
            using (MultiUser lMU = IUContainer.Resolve<MultiUser>())
            {
                using (ProgramInfo lPI = IUContainer.Resolve<ProgramInfo>())
                {
                    lPI.ProgramUser = lMU.GetAllUser();

                    if (lPI.ProgramUser.Count <= 0)
                    {
                        User pUser = new User { isDefault = true, Name = _lng.GetValue("Global", "DefaultUserName", "Standard"), Password = string.Empty };

                        if (!lMU.CreateNewUser(pUser))
                        {
                            IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.NoDefaultUser;
                            return false;
                        }
                    }

                    User lUser = lMU.GetUserInformation();

                    // Returns false without setting an exit code, so the shutdown uses whatever
                    // code is already stored.
                    if (lUser == null)
                        return false;

                    // Read again so that the list includes a default user created just above.
                    lPI.ProgramUser = lMU.GetAllUser();

                    if (!string.IsNullOrWhiteSpace(lUser.Password))
                    {
                        if (!lMU.LoadUser(lUser))
                            lPI.IsBlockButtonEnabled = false;
                    }
                    else
                        lPI.CurrentUser = lUser;
                }

                return true;
            }
        }

        /// <summary>
        /// Compares the file's version with CurrentDatabaseVersion: higher gives a warning, an
        /// optional update hint and false; equal returns true at once; any other value is upgraded
        /// on a temporary copy that then replaces the original file.
        /// </summary>
        private bool CheckDatabaseVersion()
        {
            IDatabaseUpdater lDatabaseUpdater = (IUContainer.Resolve<IDatabaseUpdater>());
            IDatabase lDatabase = (IUContainer.Resolve<IDatabase>());
            DatabaseFile lDatabaseFile = IUContainer.Resolve<DatabaseFile>();

            using (DatabaseInfo lInfo = (IUContainer.Resolve<DatabaseInfo>()))
            {
                #region Database Version Higher

                if (lInfo.Database.Version > Functions.Common.CurrentDatabaseVersion)
                {
                    bool lUpdateAvailable = false;
                    // Check4UpdateAsync runs in the background; lUpdateAvailable is read only
                    // after the first message box closes, so it counts an update reported by then.
                    UpdateCaller pUpdater = new UpdateCaller(new Updater(AppAssemblyName.Version) { UseDownloadCounterFile = true, VersionFileURL = "https://www.sybetro.example/downloads/finanzmanager/newest/Version.xml", UpdateCounterFile = "https://www.sybetro.example/downloads/finanzmanager/updatecounter.php" }, false);
                    pUpdater.UpdateFound += () => { lUpdateAvailable = true; };
                    pUpdater.Check4UpdateAsync();

                    // The database's own version follows the text on a new line, e.g. version 12
                    // adds "Database: 12".
                    ShowMsgBox(_lng.GetValue("Application", "HigherVersionError", "Die Datenbankversion ist höher, als die von dieser Version von FinanzmanagerV8 unterstützte.") + string.Format("{1}Database: {0}", lInfo.Database.Version, Environment.NewLine), MessageBoxButton.OK, MessageBoxImage.Warning);

                    // The second question appears only when an update was found; Yes opens the
                    // download page through the shell.
                    if (lUpdateAvailable && ShowMsgBox(_lng.GetValue("Application", "UpdateAvailableVisitSite", ""), MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                        Process.Start(new ProcessStartInfo("https://www.sybetro.example/category/programmversionen/"));

                    return false;
                }

                #endregion Database Version Higher
                #region Database Version Old

                // Reached for any version lower than the supported one.
                if (lInfo.Database.Version != Functions.Common.CurrentDatabaseVersion)
                {
                    string lDatabaseFileCopyTrial2 = string.Empty;

                    try
                    {
                        // The upgrade runs on this copy, with a connection string built for the
                        // copy's path, so the original file is untouched until the upgrade
                        // succeeds.
                        lDatabaseFileCopyTrial2 = lDatabaseFile.CreateTemporaryBackup();
                        // Progress messages from the updater are shown on the splash screen.
                        lDatabaseUpdater.Notification += (message) => ChangeDxSplashScreenText(message);

                        if (lDatabaseUpdater.CheckDatabase(Functions.Common.CurrentDatabaseVersion, lDatabaseFileCopyTrial2, lInfo.Password, lInfo.GetConnectionString(lDatabaseFileCopyTrial2, lInfo.Password)))
                        {
                            // Another temporary backup is made before the original is deleted.
                            lDatabaseFile.CreateTemporaryBackup();

                            // Up to three tries to swap in the upgraded copy: success sets i to 99
                            // to leave the loop, and each failure adds 1 and waits a second. Three
                            // failures give i 1, 2, 3, and at 3 the message appears and false is
                            // returned.
                            for (int i = 0; i <= 2; )
                            {
                                try
                                {
                                    if (File.Exists(lInfo.File))
                                        File.Delete(IUContainer.Resolve<DatabaseInfo>().File);

                                    if (!File.Exists(lInfo.File))
                                    {
                                        // Waits half a second after deleting before the upgraded
                                        // copy is put in place.
                                        System.Threading.Thread.Sleep(500);
                                        File.Copy(lDatabaseFileCopyTrial2, lInfo.File);

                                        if (File.Exists(lInfo.File))
                                            i = 99;
                                        else
                                            throw new Exception();
                                    }
                                    else
                                        throw new Exception();
                                }
                                catch
                                {
                                    i++;

                                    System.Threading.Thread.Sleep(1000);

                                    if (i > 2)
                                    {
                                        ShowMsgBox("Can't replace original database with updated file!!! Critical Error!", MessageBoxButton.OK, MessageBoxImage.Warning);
                                        return false;
                                    }
                                }
                            }
                        }
                        else
                            throw new Exception("Could't update database file! Critical Error!");
                    }
                    catch (Exception Ex)
                    {
                        // Any failure of the upgrade, including a false result of CheckDatabase,
                        // is shown, logged and stored as DatabaseVersion.
                        ShowMsgBox(Ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                        GlobalExceptionHandler(Ex, false);
                        IUContainer.Resolve<ProgramSetting>().ApplicationExitCode = (int)ExitCodes.ExitCode.DatabaseVersion;
                        return false;
                    }

                    // The splash goes back to its start text after the updater's progress
                    // messages.
                    ChangeDxSplashScreenText("Starting...");
                }

                return true;

                #endregion Database Version Old
            }
        }

        /// <summary>
        /// A licence already valid gives true; otherwise a license.xml in the start-up directory is
        /// activated if it exists, and a missing file gives false.
        /// </summary>
        private bool HasValidPremiumLicense()
        {
            using (License lLicense = IUContainer.Resolve<License>())
            {
                if (lLicense.HasValidLicense())
                    return true;

                FileInfo pfLicense = new FileInfo(Path.Combine(ApplicationStartupPath, "license.xml"));

                if (!pfLicense.Exists)
                    return false;

                return lLicense.Activate(pfLicense);
            }
        }
        #endregion

        #region Container Methods

        /// <summary>
        /// Configures a new container from the "unity" section of the application configuration; on
        /// any error it shows and logs the message and returns null, which OnStartup turns into a
        /// shutdown.
        /// </summary>
        private IUnityContainer InitializeContainer()
        {
            try
            {
                UnityContainer lContainer = new UnityContainer();

                UnityConfigurationSection lSection = (UnityConfigurationSection)System.Configuration.ConfigurationManager.GetSection("unity");
                UnityConfigurationSection.CurrentSection.Configure(lContainer);

                //Auflösung für Controllerklassen
                //der Container soll nicht jedesmal eine neue ContentReader-Instanz liefern/auflösen
                lContainer.RegisterInstance(lContainer.Resolve<ContentReader>());

                // MetaDatabase and Controller.ProgramSetting become single instances in the same
                // way, so the journal forwarding, LoadArguments and LoadSettings each share one
                // object.
                lContainer.RegisterInstance(lContainer.Resolve<MetaDatabase>());
                lContainer.RegisterInstance(lContainer.Resolve<Controller.ProgramSetting>());

                return lContainer;
            }
            catch (Exception Ex)
            {
                ShowMsgBox(string.Format("Error creating Unity: {0}{1}", Environment.NewLine, Ex.Message), MessageBoxButton.OK, MessageBoxImage.Error);
                GlobalExceptionHandler(Ex);
                return null;
            }
        }
        #endregion

        #region Exception Handling

        /// <summary>
        /// Scans all arguments for /xml= and /log=; the value is lower-cased with the prefix
        /// removed, and a later argument overwrites an earlier one. Example:
        /// "/xml=%APPDATA%\My.xml" becomes "%appdata%\my.xml", which is then expanded. Priority is
        /// the /xml path, then a pInstall.xml marked mobile, then the settings file under the
        /// APPDATA folder.
        /// </summary>
        private void LoadArguments()
        {
            System.Collections.Generic.List<string> Args = Environment.GetCommandLineArgs().ToList();
            string lFile = string.Empty;
            string lLogFilePath = string.Empty;

            foreach (string pStr in Args)
            {
                if (pStr.Contains("/xml="))
                    lFile = pStr.ToLower().Replace("/xml=", "");

                if (pStr.Contains("/log="))
                    lLogFilePath = pStr.ToLower().Replace("/log=", "");
            }

            if (String.IsNullOrWhiteSpace(lFile))
            {
                string lSFile = Path.Combine(ApplicationStartupPath, "pInstall.xml");

                if (File.Exists(lSFile))
                {
                    try
                    {
                        // Any error while reading pInstall.xml is swallowed, leaving the file
                        // unused and IsMobileVersion false.
                        if (File.Exists(lSFile) && Convert.ToBoolean(IUContainer.Resolve<IXml>().ReadValue(lSFile, "Finanzmanager/Settings/MobileDevice", "Value")))
                        {
                            IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile = lSFile;

                            IsMobileVersion = true;
                        }
                    }
                    catch { }
                }
            }
            else
            {
                if (lFile.Contains("%"))
                    lFile = Environment.ExpandEnvironmentVariables(lFile);

                IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile = lFile;
            }

            // This fallback also applies when pInstall.xml exists but is not marked as a mobile
            // device.
            if (string.IsNullOrWhiteSpace(IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile))
                IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile = Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString(), @"SybeTro\Einstellungen.xml");

            // Re-registers Logger with DEBUG level, the constructor arguments shown and the given
            // path, so later Resolve<Logger> calls build it with these values.
            if (!string.IsNullOrWhiteSpace(lLogFilePath))
                IUContainer.RegisterType<Logger>(new InjectionConstructor(Logger.ELogLevel.DEBUG, "5", lLogFilePath));
        }

        /// <summary>
        /// Invoke runs the body on the UI thread and blocks the calling thread; the body logs,
        /// shows the error window modally, exits all dispatcher frames and ends the process with
        /// code 199. Any error inside is swallowed.
        /// </summary>
        private void UnhandledExceptionHandler(object sender, Exception e)
        {
            try
            {
                Current.Dispatcher.Invoke(new Action(() =>
                {
                    Exception UnhandledException = Functions.Common.CreateNewException("UnhandledException", e);

                    using (Logger lLogger = IUContainer.Resolve<Logger>())
                    {
                        lLogger.WriteLog("UnhandledExceptionHandler", UnhandledException, sender);

                        using (ErrorWindow lErrWin = IUContainer.Resolve<ErrorWindow>(new ResolverOverride[] { new ParameterOverrides { { "name", "Anwendungsfehler" }, { "exception", e } } }))
                            IUContainer.Resolve<WindowController>().ShowDialog(lErrWin);

                        Dispatcher.ExitAllFrames();

                        Environment.Exit(199);
                    }
                }));
            }
            catch { }
        }

        private void Unhandled_Application_Exceptions(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            UnhandledExceptionHandler(sender, e.Exception);

            // Marks the exception handled so WPF does not apply its default handling; the handler
            // has already ended the process itself.
            e.Handled = true;
        }

        private void Unhandled_AppDomain_Exceptions(object sender, UnhandledExceptionEventArgs e)
        {
            // ExceptionObject need not be an Exception; then null is passed on.
            UnhandledExceptionHandler(sender, e.ExceptionObject as Exception);
        }

        //Nutzung des Wrappers überall im Messagebox und dem Logging
        public static void GlobalExceptionHandler(Exception Ex, bool ShowErrorWindow = true)
        {
            try
            {
                // On the UI thread it logs and, if asked, shows the error window. From other
                // threads it queues itself with BeginInvoke, so the caller does not wait and
                // logging happens later. A failure while logging is shown as a message box.
                if (Current.Dispatcher.Thread.Equals(Thread.CurrentThread))
                {
                    using (Logger _logger = IUContainer.Resolve<Logger>())
                    {
                        _logger.WriteLog("UnhandledExceptionHandler", Ex);

                        if (ShowErrorWindow)
                        {
                            using (ErrorWindow lErrWin = IUContainer.Resolve<ErrorWindow>(new ResolverOverride[] { new ParameterOverrides { { "name", "Upps" }, { "exception", Ex } } }))
                                IUContainer.Resolve<WindowController>().ShowDialog(lErrWin);
                        }
                    }
                }
                else
                {
                    Current.Dispatcher.BeginInvoke(new Action(() => GlobalExceptionHandler(Ex, ShowErrorWindow)));
                }
            }
            catch (Exception Exception)
            {
                ShowMsgBox(Exception, "GlobalExceptionHandler");
            }
        }

        /// <summary>
        /// Joins the messages from the outer to the innermost exception, one per line, e.g. outer
        /// "A" with inner "B" gives "A" and "B" on two lines; null gives an empty string.
        /// </summary>
        private static string GetExceptionMessages(Exception Ex)
        {
            string lRetStr = string.Empty;

            if (Ex == null)
                return lRetStr;

            lRetStr = Ex.Message;

            if (!string.IsNullOrEmpty(GetExceptionMessages(Ex.InnerException)))
                lRetStr += Environment.NewLine + GetExceptionMessages(Ex.InnerException);

            return lRetStr;
        }
        #endregion

        #region "Programm Beenden"
        /// <summary>
        /// A non-zero Environment.ExitCode skips the backup. Otherwise both backup outcome events
        /// lead to ShutdownApplication, and the backup runs on a task after a 300 ms pause,
        /// followed by disposal of MetaDatabase.
        /// </summary>
        public void MainWindowClosing(object sender, EventArgs e)
        {
            if (Environment.ExitCode != 0)
                return;

            try
            {
                DatabaseFile DatabaseFile = IUContainer.Resolve<DatabaseFile>();
                DatabaseFile.BackupCompleted += (lo, le) => { ShutdownApplication(); };

                DatabaseFile.BackupCreationError += (lo, le) => { ShutdownApplication(); };

                DatabaseFile.VerifyAutoBackup();

                _BackupBusyIndicator = new View.Window.BusyIndicator { BusyIndicatorText = _lng.GetValue("Application", "CreatingBackup", "Backup is being created ...") };
                _BackupBusyIndicator.Show();

                Task.Factory.StartNew(() =>
                {
                    System.Threading.Thread.Sleep(300);

                    DatabaseFile.CreateBackup(false);
                    IUContainer.Resolve<MetaDatabase>().Dispose();
                });
            }
            catch (Exception Ex)
            {
                // If anything fails before the task starts, the error is shown and the program
                // shuts down without a backup.
                ShowMsgBox(Ex);
                ShutdownApplication();
            }
        }

        /// <summary>
        /// Marshals itself onto the dispatcher thread when called from elsewhere, such as from the
        /// backup events, then shuts down with the stored exit code.
        /// </summary>
        private void ShutdownApplication()
        {
            if (!Current.Dispatcher.CheckAccess())
            {
                Current.Dispatcher.Invoke((Action)(() => ShutdownApplication()));
                return;
            }

            Current.Shutdown((int)IUContainer.Resolve<ProgramSetting>().ApplicationExitCode);
        }
        #endregion

        #region preRender

        /// <summary>
        /// Initalize and render large views before showing application MainWindow
        /// </summary>
        private void PreRenderLargeViews()
        {
            // Resolves the Bookings and Statistic view models with preRender true, except the one
            // that is the default workspace; any error only skips pre-rendering.
            try
            {
                var ViewModels = new Finanzmanager.CustomTypes.List<object>();

                if (IUContainer.Resolve<ProgramSetting>().DefaultWorkspace != ProgramSetting.EWorkspace.Bookings)
                    ViewModels.Add(IUContainer.Resolve<Bookings>(new ResolverOverride[] { new ParameterOverrides { { "name", "PreRenderBookings" }, { "preRender", true } } }));

                if (IUContainer.Resolve<ProgramSetting>().DefaultWorkspace != ProgramSetting.EWorkspace.Statistic)
                    ViewModels.Add(IUContainer.Resolve<Statistic>(new ResolverOverride[] { new ParameterOverrides { { "name", "PreRenderStatistic" }, { "preRender", true } } }));

                PreRenderInitializeViews(ViewModels);
            }
            catch { }
        }

        /// <summary>
        /// Builds a view for each view model whose exact type is Bookings or Statistic, places it
        /// in PreRenderGrid and hooks Loaded. A missing grid ends the method; a timer later
        /// disposes the view models of any views still there and clears the grid.
        /// </summary>
        private void PreRenderInitializeViews(System.Collections.Generic.List<object> WrkSpcViewModels)
        {
            try
            {
                Grid PreRenderGrid = MainWindow.FindName("PreRenderGrid") as Grid;
                if (PreRenderGrid == null)
                    return;

                foreach (var dataContext in WrkSpcViewModels)
                {
                    Views.WorkspaceBase WorkSpaceView = null;
                    // Exact type comparison: a subclass of either view model gets no view and is
                    // skipped.
                    if (dataContext.GetType() == typeof(Bookings))
                        WorkSpaceView = new Views.Bookings { DataContext = dataContext };
                    else if (dataContext.GetType() == typeof(Statistic))
                        WorkSpaceView = new Views.Statistic { DataContext = dataContext };

                    if (WorkSpaceView != null)
                    {
                        PreRenderGrid.Children.Add(WorkSpaceView);
                        WorkSpaceView.Loaded += PreRenderViewLoaded;
                    }
                }

                System.Windows.Threading.DispatcherTimer ClearTimer = new System.Windows.Threading.DispatcherTimer();
                // TimeSpan(days, hours, minutes, seconds) here is 5 minutes; the timer stops
                // itself on its first tick, so it runs once.
                ClearTimer.Interval = new TimeSpan(0, 0, 5, 0);
                ClearTimer.Tick += (o, e) =>
                            {
                                ClearTimer.Stop();
                                foreach (Object obj in PreRenderGrid.Children)
                                {
                                    var dataContextProperty = obj.GetType().GetProperty("DataContext");
                                    if (dataContextProperty != null)
                                    {
                                        var dataContext = dataContextProperty.GetValue(obj, null);
                                        if (dataContext is IDisposable)
                                            ((IDisposable)dataContext).Dispose();
                                        dataContext = null;
                                    }
                                }
                                PreRenderGrid.Children.Clear();
                            };
                ClearTimer.Start();
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Once a pre-rendered view has loaded, the handler is unhooked, its view model disposed
        /// and the view removed from PreRenderGrid.
        /// </summary>
        private void PreRenderViewLoaded(object o, EventArgs e)
        {
            ContentControl v = o as ContentControl;

            if (v == null)
                return;

            v.Loaded -= PreRenderViewLoaded;

            ((IDisposable)v.DataContext).Dispose();
            (MainWindow.FindName("PreRenderGrid") as Grid).Children.Remove(v);
            o = null;
        }

        #endregion preRender

        #region MsgBox

        /// <summary>
        /// A null exception or an empty message chain returns None without a dialog; a Notice goes
        /// on its own line above the messages, and a warning icon is shown.
        /// </summary>
        public static MessageBoxResult ShowMsgBox(Exception Ex, string Notice = null)
        {
            if (Ex == null)
                return MessageBoxResult.None;

            string str = GetExceptionMessages(Ex);

            if (string.IsNullOrEmpty(str))
                return MessageBoxResult.None;

            return ShowMsgBox((Notice == null ? "" : Notice + Environment.NewLine) + str, "", MessageBoxButton.OK, MessageBoxImage.Warning);
        }

        public static MessageBoxResult ShowMsgBox(string Message)
        {
            return ShowMsgBox(Message, "", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        public static MessageBoxResult ShowMsgBox(string Message, MessageBoxButton Buttons, MessageBoxImage BoxImage)
        {
            return ShowMsgBox(Message, "", Buttons, BoxImage);
        }

        /// <summary>
        /// Returns None when no Application exists; from other threads it blocks through Invoke
        /// until the user answers. An active splash is closed first so the box is not hidden, and
        /// an empty title falls back to the product title.
        /// </summary>
        public static MessageBoxResult ShowMsgBox(string Message, string Title, MessageBoxButton Buttons, MessageBoxImage BoxImage)
        {
            if (Current == null)
                return MessageBoxResult.None;

            if (!Current.Dispatcher.CheckAccess())
                return Current.Dispatcher.Invoke<MessageBoxResult>(() => { return ShowMsgBox(Message, Title, Buttons, BoxImage); });

            if (DevExpress.Xpf.Core.DXSplashScreen.IsActive)
                HideDxSplashScreen();

            Title = string.IsNullOrEmpty(Title) ? "FinanzmanagerV8" : Title;

            return DevExpress.Xpf.Core.DXMessageBox.Show(Message, Title, Buttons, BoxImage);
        }
        #endregion MsgBox

        public void OnAppStartup_UpdateThemeName(object sender, StartupEventArgs e)
        {
            DevExpress.Xpf.Core.ApplicationThemeHelper.UpdateApplicationThemeName();
        }

        /// <summary>
        /// Does nothing when no splash is shown, as after HideDxSplashScreen; otherwise the text
        /// goes to the splash window through CallSplashScreenMethod.
        /// </summary>
        private static void ChangeDxSplashScreenText(string Text)
        {
            if (DevExpress.Xpf.Core.DXSplashScreen.IsActive)
                DevExpress.Xpf.Core.DXSplashScreen.CallSplashScreenMethod<View.Window.SplashScreen>((View.Window.SplashScreen lSplashScreen) => { lSplashScreen.ChangeDisplayText(Text); });
        }

        /// <summary>
        /// Does nothing when no splash is active, so ShowMsgBox, the catch blocks and the completed
        /// handler can all call it.
        /// </summary>
        private static void HideDxSplashScreen()
        {
            if (DevExpress.Xpf.Core.DXSplashScreen.IsActive)
                DevExpress.Xpf.Core.DXSplashScreen.Close();
        }
    }
}
