/*
 * Acts as the view model of the main window: it builds the ribbon commands, the workspace switch
 * buttons and the backstage pages, opens the start workspace, and keeps the account list, the
 * selected account, the balances and the balance chart in line with ProgramInfo. Workspaces,
 * dialogs and settings all come from the Unity container IUContainer, and every workspace change
 * goes through the ActiveWorkspace setter, which disposes the page it replaces. The constructor
 * first creates commands, buttons and backstage pages, then picks the start workspace, and only
 * then attaches its handlers for account, repository, database, month, year and setting changes.
 * Repository updates that arrive on another thread are moved to the UI dispatcher before the
 * account list and chart are rebuilt. Several getters, such as SelectedBankAccount and
 * TotalBankAccountBalance, change shared state as a side effect of being read.
 */
using Finanzmanager.CustomTypes;

namespace Finanzmanager.ViewModel.Window
{
    using Classes.Functions;
    using Classes.Helper.View;
    using Controller;
    using DataAccess;
    using Microsoft.Practices.Unity;
    using Model;
    using Repositories;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;
    using Utilities.CustomTypes;
    using ChartValue = Control.ChartValue;
    using SwitchWorkspaceButton = Control.SwitchWorkspaceButton;
    using Workspace = Usercontrol.Workspace;
    using Workspacebase = Usercontrol.WorkspaceBase;
    using BankAccount = Model.BankAccount;
    using ProgramSetting = Repositories.ProgramSetting;

    public class MainWindow : ViewModelBase
    {
        public event EventHandler CloseApplication;

        /// <summary>
        /// Backing field of ActiveWorkspace; it is replaced only inside that setter, which takes
        /// focus away from the old page and disposes it unless it is UpdatePage.
        /// </summary>
        private Workspacebase _ActiveWorkspace;

        /// <summary>
        /// Remembers the account that the SelectedBankAccount getter last returned, and the
        /// selection in place just before a month change, so the getter can restore the selection
        /// by ID after ProgramInfo.SelectedBankAccount has been cleared.
        /// </summary>
        private BankAccount _LastSelectedBankAccount;

        /// <summary>
        /// Set by SwitchUser; UpdateComboxBankAccounts reads it once, resets it and then selects
        /// the new user's default account, so later list updates keep the user's own choice.
        /// </summary>
        private bool _UseDefaultBankAccountAfterUserSwitch; //just for one switch event

        /// <summary>
        /// Holds the current chart; CreateBankAccountChart builds a complete new chart every time
        /// instead of changing this one.
        /// </summary>
        private Visifire.Charts.Chart _BankAccountChart;

        #region Properties

        /// <summary>
        ///     True, wenn eine neue Version verfuegbar ist.
        /// </summary>
        private bool _IsNewVersionAvailable;
        /// <summary>
        ///     Get/Set true, wenn eine neue Version verfuegbar ist.
        /// </summary>
        public bool IsNewVersionAvailable
        {
            get { return _IsNewVersionAvailable; }
            set
            {
                _IsNewVersionAvailable = value;
                // The notification is raised on every assignment, even when the value does not
                // change, unlike the window-size setters below.
                OnPropertyChanged("IsNewVersionAvailable");
            }
        }

        /// <summary>
        ///     True, wenn die Update-Seite aktiv ist.
        /// </summary>
        private bool _IsUpdateTabSelected;
        /// <summary>
        ///     Gt/Set true, wenn die Update-Seite aktiv ist.
        /// </summary>
        public bool IsUpdateTabSelected
        {
            get { return _IsUpdateTabSelected; }
            set
            {
                _IsUpdateTabSelected = value;
                // Selecting the tab switches to the page created by CheckForUpdates; deselecting
                // it leaves the active workspace as it is.
                if (value)
                    ActiveWorkspace = UpdatePage;

                OnPropertyChanged("IsUpdateTabSelected");
            }
        }

        /// <summary>
        ///     Die Update-Seite.
        /// </summary>
        public Workspace.UpdatePage UpdatePage { get; private set; }

        /// <summary>
        ///     Get/Set the height of the application-window.
        /// </summary>
        public double WindowSizeH
        {
            // The size is held by the ProgramSetting resolved from the container on each access,
            // so this view model keeps no copy of its own.
            get { return IUContainer.Resolve<ProgramSetting>().WindowSizeH; }
            set
            {
                // An unchanged height returns early, so the settings XML is not rewritten and no
                // notification is raised.
                if (value.Equals(WindowSizeH))
                    return;

                IUContainer.Resolve<ProgramSetting>().WindowSizeH = value;
                // Stored as text through double.ToString(), which formats with the current
                // culture, under the Common settings node.
                WriteValueToXml("Finanzmanager/Settings/Common", "WindowSizeH", value.ToString(), null);
                OnPropertyChanged("WindowSizeH");
            }
        }

        /// <summary>
        ///     Get/Set the width of the application-window.
        /// </summary>
        public double WindowSizeW
        {
            // Same pattern as WindowSizeH: read from the container's ProgramSetting, written to
            // the Common node only when the value differs.
            get { return IUContainer.Resolve<ProgramSetting>().WindowSizeW; }
            set
            {
                if (value.Equals(WindowSizeW))
                    return;

                IUContainer.Resolve<ProgramSetting>().WindowSizeW = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "WindowSizeW", value.ToString(), null);
                OnPropertyChanged("WindowSizeW");
            }
        }

        /// <summary>
        ///     Returns IsInCriticalDirectory.
        /// </summary>
        public bool NotRecommendedDirectoryUsed
        {
            // Evaluated again on every read; DatabaseInfo_Changed raises the notification for it
            // whenever the database file changes.
            get { return DatabaseIsInCriticalDirectory(); }
        }

        /// <summary>
        ///     Dictionary for the backstage-workspaces. Key = Name of the workspace, value = workspace.
        /// </summary>
        public Dictionary<string, Workspacebase> BackstageWorkspaces { get; }

        /// <summary>
        ///     Get/Set the active workspace.
        /// </summary>
        public Workspacebase ActiveWorkspace {
            get { return _ActiveWorkspace; }
            set {
                // Null, or a page of the same type as the current one, does not replace anything:
                // the newly resolved duplicate is disposed and only a notification is raised, so
                // the current page keeps its state. Example: clicking Bookings while Bookings is
                // shown resolves a second Bookings page, disposes it and keeps the first.
                if (value == null || ( _ActiveWorkspace != null && _ActiveWorkspace.GetType().Equals(value.GetType()) )) {
                    if (value != null)
                        value.Dispose();

                    // Da keine neue Aktive Seite gesetzt wurde muss die aktuelle Seite nicht neu erstellt werden.
                    OnPropertyChanged("ActiveWorkspace");
                    return;
                }
                
                // The old workspace loses focus and, unless it is the update page, is disposed before the new one is assigned;
                // after this block the field is null, so the second dispose check below never
                // finds anything to dispose.
                if (ActiveWorkspace != null) {
                    // Letzte Aktive Workspace deaktivieren
                    _ActiveWorkspace.HasFocus = false;
                    // Ansonsten wird die alte View beim neuen aufruf wiederverwendet.
                    if (_ActiveWorkspace != UpdatePage)
                        _ActiveWorkspace.Dispose();
                    _ActiveWorkspace = null;
                }

                if (ActiveWorkspace != null)
                    ActiveWorkspace.Dispose();

                // Wenn die WorkspaceView nachgeladen werden muss, dann kann es sein das alte ViewModels noch die View nutzen.
                // Mit dieser Methode können die ViewModels die nicht mehr benötigen trennen.
                _ActiveWorkspace = value;
                // The new page is told that it is being switched to before it receives focus and
                // before bindings are notified.
                _ActiveWorkspace.isSwitchToView();

                _ActiveWorkspace.HasFocus = true;
                OnPropertyChanged("ActiveWorkspace");
            }
        }

        /// <summary>
        ///     Liste mit den eingebetteten Workspacebuttons.
        /// </summary>
        public List<SwitchWorkspaceButton> WorkspaceButtons { get; private set; }

        /// <summary>
        ///     Get/Set the selected bank account.
        /// </summary>
        public BankAccount SelectedBankAccount {
            // Reading the selection also repairs it: an ID that is no longer in BankAccounts is
            // dropped, then the current user's default account, the last selection and finally
            // ProgramInfo.BalanceAccount are tried in that order, and the result is stored in
            // _LastSelectedBankAccount.
            get {
                // Check if exist in Models
                if (ProgramInfo.SelectedBankAccount != null && BankAccounts != null && BankAccounts.ToList().Find(lBankAccount => lBankAccount.ID == ProgramInfo.SelectedBankAccount.ID) == null)
                    ProgramInfo.SelectedBankAccount = null;

                // The default account is used when there is neither a current nor a remembered
                // selection, or during startup whenever accounts are loaded, so at startup the
                // user's default replaces any earlier choice; when the user has no default account
                // the selection stays unchanged.
                if ((ProgramInfo.SelectedBankAccount == null && _LastSelectedBankAccount == null) || (ProgramInfo.IsApplicationOnStartup && BankAccounts != null && BankAccounts.Count > 0)) {
                    // Defaultkonto auswaehlen
                    var lDefaultBankAccount = BankAccounts.ToList().Find(lBankAccount => ProgramInfo.CurrentUser.Equals(lBankAccount.User) && lBankAccount.IsDefault);
                    if (lDefaultBankAccount != null)
                        ProgramInfo.SelectedBankAccount = lDefaultBankAccount;
                }
                else if (_LastSelectedBankAccount != null && ProgramInfo.SelectedBankAccount == null) {
                    // A remembered ID above zero, or exactly -2, is looked up again in
                    // BankAccounts so the current instance is used; any other ID falls back to the
                    // first account flagged IsDefault, for whichever user.
                    if (_LastSelectedBankAccount.ID > 0 || _LastSelectedBankAccount.ID == -2)
                        ProgramInfo.SelectedBankAccount = BankAccounts.ToList().Find(item => item.ID == _LastSelectedBankAccount.ID);
                    else // ansonsten das Standartkonto der Datenbank nutzen
                        ProgramInfo.SelectedBankAccount = BankAccounts.ToList().Find(item => item.IsDefault);
                }

                // When no rule above found an account, the balance account is used, so the getter
                // only returns null if that one is null as well.
                if (ProgramInfo.SelectedBankAccount == null)
                    ProgramInfo.SelectedBankAccount = ProgramInfo.BalanceAccount;
                
                // Raised on every read, so bound balance displays refresh whenever the selection
                // is read.
                OnPropertyChanged("SelectedBankAccountBalance");
                _LastSelectedBankAccount = ProgramInfo.SelectedBankAccount;
                return ProgramInfo.SelectedBankAccount;
            }
            set {
                // The setter raises no SelectedBankAccount notification itself; it only stores the
                // value in ProgramInfo and rebuilds the chart for it.
                ProgramInfo.SelectedBankAccount = value;
                CreateBankAccountChart();
            }
        }

        /// <summary>
        ///     Get/Set the bank accounts.
        /// </summary>
        public ObservableCollection<BankAccount> BankAccounts { get; set; }

        /// <summary>
        ///     Returns in the current month/year the total of bank account balance.
        /// </summary>
        public decimal SelectedBankAccountBalance {
            // Balance of the selected account for the selected month and year; the last argument
            // is true here and false in TotalBankAccountBalance.
            get { return ProgramInfo.GetMonthBankBalance(ProgramInfo.SelectedBankAccount, ProgramInfo.SelectedMonth, Convert.ToInt32(ProgramInfo.SelectedYear), true); }
        }

        /// <summary>
        /// Bank-Kontostand Diagramm
        /// </summary>
        public Visifire.Charts.Chart BankAccountChart {
            get { return _BankAccountChart; }
            set {
                _BankAccountChart = value;
                OnPropertyChanged("BankAccountChart");
            }
        }


        /// <summary>
        ///     Returns in the current month/year the total of bank account balance.
        /// </summary>
        public double TotalBankAccountBalance {
            // Reading this property also rebuilds CurrentBankAccountBalances, so that list stays
            // null until this getter has run once.
            get {
                double Value = 0;
                // A new list is created on each read, so code holding the old list does not see
                // later balances.
                CurrentBankAccountBalances = new List<BankAccountBalance>();
                ProgramInfo.BankAccounts.ToList().ForEach(lBankAccount =>
                        {
                            if (!lBankAccount.IsActive)
                                return;

                            double lBalance = Convert.ToDouble(ProgramInfo.GetMonthBankBalance(lBankAccount, ProgramInfo.SelectedMonth, Convert.ToInt32(ProgramInfo.SelectedYear), false));
                            Value += lBalance;
                            // Inactive accounts are skipped, and accounts with an ID of zero or
                            // less count towards the total but get no row in the list. Example:
                            // account 1 at 100, inactive account 2 at 50 and account -2 at 30 give
                            // a total of 130 and a list with only account 1.
                            if (lBankAccount.ID > 0)
                                CurrentBankAccountBalances.Add(new BankAccountBalance() { Balance = Convert.ToDecimal(lBalance), BankAccount = lBankAccount });
                        });

                return Value;
            }
        }

        /// <summary>
        ///     Returns the bookings for the current bankaccount and month.
        /// </summary>
        public List<BankAccountBalance> CurrentBankAccountBalances { get; set; }

        #region ExtendedSearch

        /// <summary>
        ///     Get/Set the options for an extended search.
        /// </summary>
        public SearchOptions ExtendedSearchOptions { get; set; }

        /// <summary>
        ///     True, wenn eine erweiterte Suche durchgeführt wird.
        /// </summary>
        private bool _isInExtendedSearch;
        /// <summary>
        ///     Get/Set true, if the search is running.
        /// </summary>
        public bool isInExtendedSearch { get { return _isInExtendedSearch; }
            // Set to true by RunExtendedSearch and reset by the SearchCompleted handler that it
            // attaches to the Bookings page.
            set { _isInExtendedSearch = value;
                OnPropertyChanged("isInExtendedSearch");
            }
        }

        #endregion ExtendedSearch

        #endregion Properties

        #region Constructor

        /// <summary>
        ///     Initializes a new instance of the <see cref="MainWindow" /> class.
        /// </summary>
        /// <param name="name">
        ///     Name of Window
        /// </param>
        /// <param name="unityContainer">
        ///     Container
        /// </param>
        public MainWindow(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Wird an dieser Stelle initialisiert damit die Umgang die controls
            //  sieht, auch wenn die controls geladen werden obwohl sie noch nicht sichtbar sind.
            WorkspaceButtons = new List<SwitchWorkspaceButton>();
            
            // The collections are created before the Create methods run, because those methods and
            // the start workspace fill them.
            BankAccounts = new ObservableCollection<BankAccount>();
            BackstageWorkspaces = new Dictionary<string, Workspacebase>();
            ExtendedSearchOptions = new SearchOptions
            {
                IncludeAllAllowedUser = false
            };

            // CreateCommands clears and refills Commands, CreateWorkspacebuttons replaces the
            // button list, and CreateBackstageWorkspaces adds its three pages; the start workspace
            // below needs the buttons to exist.
            CreateCommands();
            CreateWorkspacebuttons();
            CreateBackstageWorkspaces();
            
            // The saved start workspace picks its button by name; passing the button to
            // WorkspacebuttonClick marks it as the selected one. Default, or any other value,
            // opens the first button, which is either Dashboard or Homepage depending on
            // ShowDashboard.
            if (ProgramSetting.DefaultWorkspace == ProgramSetting.EWorkspace.Bookings)
                WorkspacebuttonClick(WorkspaceButtons.Find(lWrkspcBtn => lWrkspcBtn.Name == "BtnWrkspcBookings"));

            else if (ProgramSetting.DefaultWorkspace == ProgramSetting.EWorkspace.Statistic)
                WorkspacebuttonClick(WorkspaceButtons.Find(lWrkspcBtn => lWrkspcBtn.Name == "BtnWrkspcStatistic"));

            else if (ProgramSetting.DefaultWorkspace == ProgramSetting.EWorkspace.YearPage)
                WorkspacebuttonClick(WorkspaceButtons.Find(lWrkspcBtn => lWrkspcBtn.Name == "BtnWrkspcYearPage"));
            
            else
                WorkspacebuttonClick(WorkspaceButtons.Find(lWrkspcBtn => lWrkspcBtn.Name == "BtnWrkspcDashboard" || lWrkspcBtn.Name == "BtnWrkspcHomepage"));


            // Handlers are attached only after the start workspace is open, so nothing before this
            // point reacts to account, repository, database, month, year or setting changes.
            BankAccounts.CollectionChanged += BankAcoounts_Changed;

            DatabaseInfo.PropertyChanged += DatabaseInfo_Changed;
            ProgramInfo.RepositoryUpdated += RepositoryUpdated;
            ProgramInfo.YearChanged += ProgramInfos_YearChanged;
            ProgramInfo.MonthChanged += ProgramInfos_MonthChanged;
            ProgramSetting.PropertyChanged += ProgramSettings_Changed;

            // The update search runs only when AutoSearch is enabled; otherwise UpdatePage is
            // never created.
            if (ProgramSetting.AutoSearch)
                CheckForUpdates();
        }

        #endregion

        #region Methods

        #region CreateBackstageWorkspaces

        private void CreateBackstageWorkspaces()
        {
            // Each backstage page is resolved once, with preRender false, and stored under its
            // name; Dictionary.Add throws on a repeated key, so this may run only once per
            // instance.
            BackstageWorkspaces.Add("ProgramSettings", IUContainer.Resolve<Usercontrol.Backstage.ProgramSettings>(new ParameterOverride("name", "ProgramSettings"), new ParameterOverride("preRender", false)));
            BackstageWorkspaces.Add("Database", IUContainer.Resolve<Usercontrol.Backstage.Database>(new ParameterOverride("name", "Database"), new ParameterOverride("preRender", false)));
            BackstageWorkspaces.Add("General", IUContainer.Resolve<Usercontrol.Backstage.General>(new ParameterOverride("name", "General"), new ParameterOverride("preRender", false)));
        }

        #endregion CreateBackstageWorkspaces

        #region CreateWorkspacebuttons

        private void CreateWorkspacebuttons()
        {
            // Replaces the list created in the constructor; every button calls
            // WorkspacebuttonClick, and the order of the Add calls is the order of the buttons:
            // overview, bookings, statistic, year page.
            WorkspaceButtons = new List<SwitchWorkspaceButton>();
            var lAction = new Action<object>(WorkspacebuttonClick);
            // The first button is named after the overview page that ShowDashboard selects;
            // ProgramSettings_Changed replaces this button when that setting changes. Labels are
            // empty here.
            var lSetCommand = new Command(ProgramSetting.ShowDashboard ? "BtnWrkspcDashboard" : "BtnWrkspcHomepage", "", new RelayCommand(lAction, null, false));

            WorkspaceButtons.Add(new SwitchWorkspaceButton { SetCommand = lSetCommand });
            lSetCommand = new Command("BtnWrkspcBookings", "", new RelayCommand(lAction, null, false));
            WorkspaceButtons.Add(new SwitchWorkspaceButton { SetCommand = lSetCommand });
            lSetCommand = new Command("BtnWrkspcStatistic", "", new RelayCommand(lAction, null, false));
            WorkspaceButtons.Add(new SwitchWorkspaceButton { SetCommand = lSetCommand });
            lSetCommand = new Command("BtnWrkspcYearPage", "", new RelayCommand(lAction, null, false));
            WorkspaceButtons.Add(new SwitchWorkspaceButton { SetCommand = lSetCommand });


            OnPropertyChanged("WorkspaceButtons");
        }

        /// <summary>
        /// Accepts either a button, which becomes the only selected one and supplies its Name, or a
        /// plain string name; any other sender leaves the name empty. A null button from a failed
        /// Find in the constructor therefore opens nothing.
        /// </summary>
        protected void WorkspacebuttonClick(object sender)
        {
            var lName = string.Empty;
            if (sender is SwitchWorkspaceButton) {
                var lSender = (SwitchWorkspaceButton) sender;
                WorkspaceButtons.ForEach(lButton => lButton.IsSelected = false);
                lSender.IsSelected = true;
                lName = lSender.Name;
            }
            else if (sender is string)
                lName = sender.ToString();

            // Each known name resolves a new page with preRender false; unknown names change
            // nothing, and a page of the already active type is discarded by the ActiveWorkspace
            // setter.
            switch (lName) {
                case "BtnWrkspcHomepage":
                    ActiveWorkspace = IUContainer.Resolve<Workspace.Homepage>(new ParameterOverride("name", "HomePage"), new ParameterOverride("preRender", false));
                    break;
                case "BtnWrkspcDashboard":
                    ActiveWorkspace = IUContainer.Resolve<Workspace.Dashboard>(new ParameterOverride("name", "Dashboard"), new ParameterOverride("preRender", false));
                    break;
                case "BtnWrkspcBookings":
                    ActiveWorkspace = IUContainer.Resolve<Workspace.Bookings>(new ParameterOverride("name", "Bookings"), new ParameterOverride("preRender", false));
                    break;
                case "BtnWrkspcStatistic":
                    ActiveWorkspace = IUContainer.Resolve<Workspace.Statistic>(new ParameterOverride("name", "Statistic"), new ParameterOverride("preRender", false));
                    break;
                case "BtnWrkspcYearPage":
                    ActiveWorkspace = IUContainer.Resolve<Workspace.YearPage>(new ParameterOverride("name", "YearPage"), new ParameterOverride("preRender", false));
                    break;
            }
        }

        #endregion

        #region CreateCommands

        /// <summary>
        /// Commands and AttachedCommands are cleared first, so a second call rebuilds the set
        /// instead of failing on repeated keys. CommandFired switches on the string form of its
        /// parameter and compares it with these names.
        /// </summary>
        private void CreateCommands()
        {
            // Button labels come from the language resource with German fallbacks; Help, Report,
            // Export, Import and StartExtendedSearch have empty fallbacks.
            Commands.Clear();
            AttachedCommands.Clear();

            Commands.Add(
                "BtnOpenHelp",
                new Command(
                    "BtnOpenHelp",
                    "",
                    new RelayCommand(o => OpenHelp())
                    )
                );

            Commands.Add(
                "BtnSetDefaultView",
                new Command(
                    "BtnSetDefaultView",
                    lng.GetValue("MainWindow", "BtnSetDefaultView", "Als Startseite festlegen"),
                    new RelayCommand(CommandFired)
                    )
                );

            // The CanExecute predicate keeps the quick sync disabled without a valid license.
            Commands.Add(
                "BtnSyncWebApp",
                new Command(
                    "BtnSyncWebApp",
                    lng.GetValue("MainWindow", "BtnSyncWebApp", "Quick-Sync mit der WebApp"),
                    new RelayCommand(CommandFired, o => ProgramSetting.HasValidLicense)
                    )
                );

            Commands.Add(
                "BtnCategories",
                new Command(
                    "BtnCategories",
                    lng.GetValue("MainWindow", "BtnCategories", "Kategorien"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnBankAccounts",
                new Command(
                    "BtnBankAccounts",
                    lng.GetValue("MainWindow", "BtnBankAccounts", "Konten"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnTags",
                new Command(
                    "BtnTags",
                    lng.GetValue("MainWindow", "BtnTags", "Tags"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnTemplates",
                new Command(
                    "BtnTemplates",
                    lng.GetValue("MainWindow", "BtnTemplates", "Vorlagen"),
                    new RelayCommand(CommandFired)
                    )
                );


            Commands.Add(
                "BtnRegularBookings",
                new Command(
                    "BtnRegularBookings",
                    lng.GetValue("MainWindow", "BtnRegularBookings", "Wiederkehrendes"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnProgrammUser",
                new Command(
                    "BtnProgrammUser",
                    lng.GetValue("MainWindow", "BtnProgrammUser", "Verwalten"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnPasswordManagement",
                new Command(
                    "BtnPasswordManagement",
                    lng.GetValue("MainWindow", "BtnPasswordManagement", "Passwörter"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnDocumentManagement",
                new Command(
                    "BtnDocumentManagement",
                    lng.GetValue("MainWindow", "BtnDocumentManagement", "Dokumente"),
                    new RelayCommand(CommandFired)
                    )
                );


            // Report, Export and Import can only run while ProgramInfo.IsBlockButtonEnabled is
            // true.
            Commands.Add(
                "BtnReport",
                new Command(
                    "BtnReport",
                    lng.GetValue("MainWindow", "BtnReport", ""),
                    new RelayCommand(CommandFired, o => ProgramInfo.IsBlockButtonEnabled)
                    )
                );

            Commands.Add(
                "BtnExport",
                new Command(
                    "BtnExport",
                    lng.GetValue("MainWindow", "BtnExport", ""),
                    new RelayCommand(CommandFired, o => ProgramInfo.IsBlockButtonEnabled)
                    )
                );


            Commands.Add(
                "BtnImport",
                new Command(
                    "BtnImport",
                    lng.GetValue("MainWindow", "BtnImport", ""),
                    new RelayCommand(CommandFired, o => ProgramInfo.IsBlockButtonEnabled)
                    )
                );

            Commands.Add(
                "BtnMobileVersion",
                new Command(
                    "BtnMobileVersion",
                    lng.GetValue("MainWindow", "BtnMobileVersion", "USB-Stick Version"),
                    new RelayCommand(CommandFired)
                    )
                );

            Commands.Add(
                "BtnCalculator",
                new Command(
                    "BtnCalculator",
                    lng.GetValue("MainWindow", "BtnCalculator", "Taschenrechner"),
                    new RelayCommand(CommandFired)
                    )
                );

            // Synchronisation needs both a valid license and IsBlockButtonEnabled.
            Commands.Add(
                "BtnSynchronize",
                new Command(
                    "BtnSynchronize",
                    lng.GetValue("MainWindow", "BtnSynchronize", "Synchronisieren"),
                    new RelayCommand(CommandFired, o => ProgramSetting.HasValidLicense && ProgramInfo.IsBlockButtonEnabled)
                    )
                );




            Commands.Add(
                "StartExtendedSearch",
                new Command(
                    "StartExtendedSearch",
                    "",
                    new RelayCommand(CommandFired)
                    )
                );
        }

        #endregion CreateCommands

        #region CommandFired

        /// <summary>
        /// A null parameter or an unknown name does nothing. Modal dialogs are wrapped in using, so
        /// their view models are disposed once ShowDialog returns; the ShowWindow cases do not
        /// dispose their view models here.
        /// </summary>
        private void CommandFired(object o)
        {
            if (o == null)
                return;

            switch (o.ToString())
            {
                case "BtnCategories":
                    // Each dialog gets a localized window title through the name parameter of its
                    // constructor.
                    using (var lManageCategories = IUContainer.Resolve<ManageCategories>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageCategories", "Kategorien verwalten"))))
                        IUContainer.Resolve<WindowController>().ShowDialog(lManageCategories);
                    break;
                case "BtnTags":
                    using (var lManageTags = IUContainer.Resolve<ManageTags>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageTags", "Tags verwalten"))))
                        IUContainer.Resolve<WindowController>().ShowDialog(lManageTags);
                    break;
                case "BtnTemplates":
                    var lManageTemplates = IUContainer.Resolve<ManageTemplates>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageTemplates", "Vorlagen verwalten")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lManageTemplates);
                    break;
                case "BtnBankAccounts":
                    var lManageBankAccounts = IUContainer.Resolve<ManageBankAccounts>(new ParameterOverride("name", lng.GetValue("MainWindow", "MnuManageKonten", "Konten verwalten")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lManageBankAccounts);
                    break;
                case "BtnRegularBookings":
                    var lManageRegularBookings = IUContainer.Resolve<ManageRegularBookings>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageCurrent", "Wiederkehrende Einnahmen und Ausgaben verwalten")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lManageRegularBookings);
                    break;
                case "BtnProgrammUser":
                    using (var lManageUser = IUContainer.Resolve<ManageUser>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageUser", "Benutzerverwaltung"))))
                        IUContainer.Resolve<WindowController>().ShowDialog(lManageUser);
                    break;
                case "BtnDocumentManagement":
                    var lManageDocuments = IUContainer.Resolve<ManageDocuments>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageDocuments", "Dokumentenverwaltung")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lManageDocuments);
                    // Initialize is called only after ShowWindow, with 0, false and false.
                    lManageDocuments.Initialize(0, false, false);
                    break;
                case "BtnPasswordManagement":
                    var lManageAccounts = IUContainer.Resolve<ManageAccounts>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageAccounts", "Passwortverwaltung")));
                    // The password window opens only when Load returns true.
                    if (lManageAccounts.Load())
                        IUContainer.Resolve<WindowController>().ShowWindow(lManageAccounts);
                    break;
                case "BtnMobileVersion":
                    // A mobile copy cannot be made from a program that already runs as a mobile
                    // version; the user gets a warning instead.
                    if (App.IsMobileVersion)
                        App.ShowMsgBox(lng.GetValue("MainWindow", "AlreadyAMobileVersion", "Aus einer mobilen Version kann nicht erneute eine mobile Version erstellt werden."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    else
                        CreateMobileApp();
                    break;
                case "BtnCalculator":
                    try
                    {
                        // Any failure to start the system calculator is shown to the user as a
                        // message and goes no further.
                        Process.Start("calc.exe");
                    }
                    catch (Exception ex)
                    {
                        App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                    break;
                case "BtnSynchronize":
                    using (var lWebSync = IUContainer.Resolve<WebSync>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleWebSync", "Online-Synchronisation"))))
                        IUContainer.Resolve<WindowController>().ShowDialog(lWebSync);
                    break;
                case "BtnReport":
                    var lReport = IUContainer.Resolve<Report>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleReport", "Report erstellen")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lReport);
                    break;
                case "BtnExport":
                    var lExport = IUContainer.Resolve<Export>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleExport", "Exportieren")));
                    IUContainer.Resolve<WindowController>().ShowWindow(lExport);
                    break;
                case "BtnImport":
                    using (var lImport = IUContainer.Resolve<ImportFile>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleImportFile", "Datei importieren"))))
                        IUContainer.Resolve<WindowController>().ShowDialog(lImport);
                    break;
                case "StartExtendedSearch":
                    RunExtendedSearch(ExtendedSearchOptions);
                    break;
                case "BtnSetDefaultView":
                    // The title of the active page decides the saved start workspace; Homepage,
                    // Dashboard or any other title saves Default, which the constructor opens as
                    // the first button. The enum name is written as text to the Common settings
                    // node.
                    if (ActiveWorkspace.Title == "Bookings")
                    {
                        ProgramSetting.DefaultWorkspace = ProgramSetting.EWorkspace.Bookings;
                        WriteValueToXml("Finanzmanager/Settings/Common", "DefaultWorkspace", Convert.ToString(ProgramSetting.EWorkspace.Bookings), null);
                    }
                    else if (ActiveWorkspace.Title == "Statistic")
                    {
                        ProgramSetting.DefaultWorkspace = ProgramSetting.EWorkspace.Statistic;
                        WriteValueToXml("Finanzmanager/Settings/Common", "DefaultWorkspace", Convert.ToString(ProgramSetting.EWorkspace.Statistic), null);
                    }
                    else if (ActiveWorkspace.Title == "YearPage")
                    {
                        ProgramSetting.DefaultWorkspace = ProgramSetting.EWorkspace.YearPage;
                        WriteValueToXml("Finanzmanager/Settings/Common", "DefaultWorkspace", Convert.ToString(ProgramSetting.EWorkspace.YearPage), null);
                    }
                    else
                    {
                        ProgramSetting.DefaultWorkspace = ProgramSetting.EWorkspace.Default;

                        WriteValueToXml("Finanzmanager/Settings/Common", "DefaultWorkspace", Convert.ToString(ProgramSetting.EWorkspace.Default), null);
                    }
                    App.ShowMsgBox("Ok", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                case "BtnSyncWebApp":
                    using (var lWebSync = IUContainer.Resolve<WebSync>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleWebSync", "Online-Synchronisation"))))
                    {
                        // The quick sync runs ImportAndSync without showing the sync window, and
                        // only when both stored credentials are non-empty; otherwise the user gets
                        // a message.
                        if (!string.IsNullOrEmpty(lWebSync.Password) && !string.IsNullOrEmpty(lWebSync.Username))
                            lWebSync.ImportAndSync();
                        else
                            App.ShowMsgBox("Either the username or password are not set.", MessageBoxButton.OK,
                                MessageBoxImage.Exclamation);
                    }
                    break;
            }
        }

        /// <summary>
        /// Ignored during startup. Otherwise the current selection is remembered for the
        /// SelectedBankAccount getter, and ContentReader.ReadAll runs as a thread-pool task, so
        /// this handler returns before the data is reloaded.
        /// </summary>
        private void ProgramInfos_MonthChanged(object o, EventArgs e)
        {
            if (ProgramInfo.IsApplicationOnStartup)
                return;

            _LastSelectedBankAccount = ProgramInfo.SelectedBankAccount;
            Task.Factory.StartNew(
                () => IUContainer.Resolve<ContentReader>().ReadAll()
                );
        }

        /// <summary>
        /// Ignored during startup. A future year sets the month to January, a past year reloads all
        /// content in the background, and the current year sets the month to today's month.
        /// Example: in year Y, choosing Y+1 sets month 1, while choosing Y-1 starts ReadAll.
        /// </summary>
        private void ProgramInfos_YearChanged(object o, EventArgs e)
        {
            if (ProgramInfo.IsApplicationOnStartup)
                return;

            if (Convert.ToInt32(ProgramInfo.SelectedYear) != DateTime.Now.Year)
            {
                if (Convert.ToInt32(ProgramInfo.SelectedYear) > DateTime.Now.Year)
                    ProgramInfo.SelectedMonth = 1;
                else
                    Task.Factory.StartNew(
                        () => IUContainer.Resolve<ContentReader>().ReadAll()
                        );
            }
            else
                ProgramInfo.SelectedMonth = (byte)DateTime.Now.Month;
        }

        #endregion

        #region RepositoryUpdated

        /// <summary>
        /// Handlers may be raised from background work such as ReadAll; the account list is only
        /// changed on the dispatcher thread.
        /// </summary>
        private void RepositoryUpdated(object o, EventArgs e)
        {
            if (Application.Current.Dispatcher.Thread.Equals(System.Threading.Thread.CurrentThread))
            {
                UpdateComboxBankAccounts();
                return;
            }

            // Invoke is synchronous, so the calling thread waits until the handler has run again
            // on the UI thread and updated the list.
            Application.Current.Dispatcher.Invoke(() => RepositoryUpdated(o, e));
        }

        #endregion

        /// <summary>
        /// Öffnet die Hilfeseite im Standardbrowser
        /// </summary>
        private void OpenHelp()
        {
            try
            {
                // Opens the online help page in the default browser.
                Common.OpenUrl("https://www.finance-help.example/hilfe/");
            }
            catch (Exception lEx)
            {
                // On failure the user sees the localized message with the exception text, and the
                // wrapped exception is also passed to the global exception handler.
                App.ShowMsgBox(lng.GetValue("MainWindow", "CouldNotStartHelp", "Die Hilfe konnte nicht gestartet werden.") + Environment.NewLine + lEx.Message, MessageBoxButton.OK,
                               MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException("OpenHelp", lEx), true);
            }
        }

        #region CreateMobileApp

        /// <summary>
        /// Returns false when the folder dialog is cancelled or any copy or write fails, and true
        /// after the success message. Files copied before a failure stay in the target folder.
        /// </summary>
        private bool CreateMobileApp()
        {
            // The mobile version is a copy of the program folder with the settings as pInstall.xml
            // (marked as mobile device) and the database in its "db" folder, as App and
            // DatabaseFile read them.
            using (var lDialog = new System.Windows.Forms.FolderBrowserDialog())
            {
                if (lDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                    return false;

                try
                {
                    // Trailing separators are removed so that the Substring below skips exactly
                    // one separator. Example: startup path C:\App and file C:\App\lang\de.xml give
                    // lang\de.xml, which is copied to the same relative path below the chosen
                    // folder.
                    string lStartupPath = App.ApplicationStartupPath.TrimEnd('\\', '/');
                    foreach (string lFile in Directory.GetFiles(lStartupPath, "*", SearchOption.AllDirectories))
                    {
                        // Every file below the program folder, including subfolders, is copied and
                        // existing files are overwritten.
                        string lTarget = Path.Combine(lDialog.SelectedPath, lFile.Substring(lStartupPath.Length + 1));
                        Directory.CreateDirectory(Path.GetDirectoryName(lTarget));
                        File.Copy(lFile, lTarget, true);
                    }

                    // Only the file name of the current database is kept; the file is copied into
                    // the "db" subfolder of the target.
                    string lDatabaseName = Path.GetFileName(DatabaseInfo.File);
                    Directory.CreateDirectory(Path.Combine(lDialog.SelectedPath, "db"));
                    File.Copy(DatabaseInfo.File, Path.Combine(lDialog.SelectedPath, "db", lDatabaseName), true);

                    string lSettingsFile = Path.Combine(lDialog.SelectedPath, "pInstall.xml");
                    File.Copy(IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile, lSettingsFile, true);
                    var lXml = IUContainer.Resolve<Contracts.Xml.IXml>();
                    lXml.WriteValue(lSettingsFile, "Finanzmanager/Settings/MobileDevice", "Value", "True");
                    // The database path is written with the #mobileDevice# placeholder followed by
                    // the file name, not as an absolute path.
                    lXml.WriteValue(lSettingsFile, "Finanzmanager/Settings/Database", "Path", string.Format("#mobileDevice#\\{0}", lDatabaseName));

                    App.ShowMsgBox(lng.GetValue("MainWindow", "MobileVersionCreated", "Die mobile Version wurde erstellt."), MessageBoxButton.OK, MessageBoxImage.Information);
                    return true;
                }
                catch (Exception ex)
                {
                    // Any IO or XML error is only shown to the user; the method then returns
                    // false.
                    App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    return false;
                }
            }
        }

        #endregion

        #region ProgramSettings_Changed

        /// <summary>
        /// Only the ShowDashboard setting is handled; an empty property name or any other property
        /// is ignored.
        /// </summary>
        void ProgramSettings_Changed(object sender, PropertyChangedEventArgs e)
        {
            if (e == null || string.IsNullOrEmpty(e.PropertyName))
                return;

            #region ShowDashboard
            // The overview button, under either name, is removed and a new one, now with a
            // localized label, is inserted at index 0, so it stays first in the list.
            if (e.PropertyName == "ShowDashboard")
            {
                var lOldButton = WorkspaceButtons.Find(lWrkSpcBtn => lWrkSpcBtn.Name == "BtnWrkspcDashboard" || lWrkSpcBtn.Name == "BtnWrkspcHomepage");
                if (lOldButton != null)
                    WorkspaceButtons.Remove(lOldButton);

                var lSetCommand = new Command(ProgramSetting.ShowDashboard ? "BtnWrkspcDashboard" : "BtnWrkspcHomepage", lng.GetValue("MainWindow", "BtnWrkspcHomepage", "Übersicht"), new RelayCommand(WorkspacebuttonClick));
                WorkspaceButtons.Insert(0, new SwitchWorkspaceButton { SetCommand = lSetCommand });
                OnPropertyChanged("WorkspaceButtons");

                // When an overview page is open, the new command runs at once, so the view
                // switches between Homepage and Dashboard to match the new setting.
                if (ActiveWorkspace.Title == "HomePage" || ActiveWorkspace.Title == "Dashboard")
                    lSetCommand.Action.Execute(lSetCommand.Parameter);
            }
            #endregion ShowDashboard
        }

        #endregion ProgramSettings_Changed

        #region DatabaseIsInCriticalDirectory

        /// <summary>
        /// True when the database folder does not exist, or when its path contains the ProgramFiles
        /// path, the ProgramFiles(x86) path or the application startup path. Example: a folder
        /// C:\Program Files\App\db with ProgramFiles set to C:\Program Files returns true. The
        /// checks use string.Contains, which is ordinal and case-sensitive.
        /// </summary>
        private bool DatabaseIsInCriticalDirectory()
        {

            try
            {
                // No database folder counts as not critical.
                if (string.IsNullOrEmpty(DatabaseInfo.Folder))
                    return false; //no db selected

                var lDi = new DirectoryInfo(DatabaseInfo.Folder);
                if (lDi == null)
                    return false;

                // A folder that does not exist is reported as critical.
                if (!lDi.Exists)
                {
                    return true; //not allowed to write
                }

                //Verzeichnis .\ProgramFiles
                var lEnvironmentPath = Environment.GetEnvironmentVariable("ProgramFiles");
                if (!string.IsNullOrEmpty(lEnvironmentPath) && lDi.FullName.Contains(lEnvironmentPath))
                {
                    return true;
                }

                //Verzeichnis .\ProgramFiles(x86)
                lEnvironmentPath = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                if (!string.IsNullOrEmpty(lEnvironmentPath) && lDi.FullName.Contains(lEnvironmentPath))
                {
                    return true;
                }

                //Aktuelle Verzeichnis oder Unterverzeichnis
                if (lDi.FullName.Contains(App.ApplicationStartupPath))
                {
                    return true;
                }

                // Any other folder is accepted.
                return false;
            }
            catch (Exception)
            {
                // Any exception while checking, such as an invalid path, is reported as not
                // critical.
                return false;
            }
        }

        #endregion DatabaseIsInCriticalDirectory

        #region DatabaseInfo_Changed

        /// <summary>
        /// Only a change of the database file is handled; it re-notifies the directory warning and
        /// the DatabaseInfo binding.
        /// </summary>
        private void DatabaseInfo_Changed(DatabaseInfo o, string name)
        {
            if (name != "File")
                return;

            OnPropertyChanged("NotRecommendedDirectoryUsed");
            OnPropertyChanged("DatabaseInfo");
        }

        #endregion DatabaseInfo_Changed

        #region RunExtendedSearch

        /// <summary>
        /// Marks the search as running and shows the Bookings page; if Bookings is already active,
        /// the existing page is kept and the cast below works on it.
        /// </summary>
        private void RunExtendedSearch(SearchOptions SearchOptions)
        {
            isInExtendedSearch = true;
            // The search options replace those of the page and the shown bookings are cleared
            // before loading. The completion handler is attached before ShowBookings, so a
            // completion raised during that call still resets the flag.
            ActiveWorkspace = IUContainer.Resolve<Workspace.Bookings>(new ParameterOverride("name", "Bookings"), new ParameterOverride("preRender", false));

            ((Workspace.Bookings) ActiveWorkspace).ShownBookings.Clear();
            ((Workspace.Bookings) ActiveWorkspace).SearchOptions = SearchOptions;

            ((Workspace.Bookings) ActiveWorkspace).SearchCompleted += (o, e) => { isInExtendedSearch = false; }; //subsribe to event
            ((Workspace.Bookings) ActiveWorkspace).ShowBookings();
        }

        #endregion RunExtendedSearch

        #region UpdateComboxBankAccounts

        /// <summary>
        /// Keeps BankAccounts, the source of the account list, in line with
        /// ProgramInfo.BankAccounts, using the ID as the key. Example: list 1, 2 and repository 1
        /// (active), 2 (inactive), 3 (active) give account 1 updated in place, account 3 added and
        /// account 2 removed.
        /// </summary>
        void UpdateComboxBankAccounts()
        {
            var lToDelete = new List<BankAccount>();
            // Existing entries are updated in place or marked; removal is done after both passes,
            // so the collection is not changed while it is being iterated.
            BankAccounts.ForEach(lBankAccount =>
            {
                var lbankTmp = ProgramInfo.BankAccounts.Find(pBankAccount => pBankAccount.ID == lBankAccount.ID);
                if (lbankTmp == null || !lbankTmp.IsActive)
                    lToDelete.Add(lBankAccount);
                else
                    lBankAccount.Update(lbankTmp);
            });

            // Only active accounts that are not yet listed are added; each Add or Remove raises
            // BankAcoounts_Changed.
            ProgramInfo.BankAccounts.ForEach(lBankAccount =>
            {
                if (!lBankAccount.IsActive)
                    return;

                if (BankAccounts.ToList().Find(pBankAccount => pBankAccount.ID == lBankAccount.ID) == null)
                    BankAccounts.Add(lBankAccount);
            });

            lToDelete.ForEach(lBankAccount => BankAccounts.Remove(lBankAccount));


            // After a user switch the new user's default account is chosen once; the flag is reset
            // first, and without a default account the selection is left to the getter's
            // fallbacks.
            if (_UseDefaultBankAccountAfterUserSwitch)
            {
                _UseDefaultBankAccountAfterUserSwitch = false;
                //Defaultkonto auswaehlen
                var lDefaultBankAccount = BankAccounts.ToList().Find(lBankAccount => ProgramInfo.CurrentUser.Equals(lBankAccount.User) && lBankAccount.IsDefault);
                if (lDefaultBankAccount != null)
                    SelectedBankAccount = lDefaultBankAccount;
            }

            // Points the selection at the list instance with the same ID. SingleOrDefault gives
            // null when the ID is gone and throws when the ID occurs twice. Each assignment also
            // rebuilds the chart.
            if (SelectedBankAccount != null)
                SelectedBankAccount = BankAccounts.Where(lBankAccount => lBankAccount.ID == SelectedBankAccount.ID).SingleOrDefault();
            
            OnPropertyChanged("SelectedBankAccount");
            OnPropertyChanged("TotalBankAccountBalance");

            // Rebuilt once more after the notifications, so the chart matches the final selection.
            CreateBankAccountChart();
        }

        /// <summary>
        /// Builds a new chart for the selected account and year and assigns it to BankAccountChart.
        /// Called from another thread, it is queued asynchronously with BeginInvoke instead of
        /// waiting like RepositoryUpdated.
        /// </summary>
        private void CreateBankAccountChart()
        {
            if (!Application.Current.Dispatcher.CheckAccess()) {
                Application.Current.Dispatcher.BeginInvoke(
                                                           (Action) (() => CreateBankAccountChart()));
                return;
            }

            // Diagramm erstellen
            var lResultDiagram = new Visifire.Charts.Chart {
                IndicatorEnabled = false,
                Margin = new Thickness(0),
                BorderThickness = new Thickness(1),
                SmartLabelEnabled = true,
                ZoomingEnabled = false,
                Bevel = false,
                ShadowEnabled = false,
                View3D = false,
                AnimationEnabled = ProgramSetting.AnimateCharts,
                AnimatedUpdate = true
            };

            lResultDiagram.Titles.Add(new Visifire.Charts.Title() {
                Text = SelectedBankAccount == null ? "" : SelectedBankAccount.Name
            });

            lResultDiagram.AxesY.Add(new Visifire.Charts.Axis {
                AxisType = Visifire.Charts.AxisTypes.Primary,
                Suffix = Classes.Functions.Common.CurrencySigns,
                Title = "",
                Grids = new Visifire.Charts.ChartGridCollection {
                    new Visifire.Charts.ChartGrid {
                        InterlacedColor = new SolidColorBrush(Classes.Functions.Converter.HexCodeToColor.FromHTML("#f5f9fa"))
                    }
                }
            });
            lResultDiagram.AxesX.Add(new Visifire.Charts.Axis {
                IntervalType = Visifire.Charts.IntervalTypes.Months,
                Interval = 1,
                ValueFormatString = "MMM"
            });

            // One point per stored balance of the selected account in the selected year, dated on
            // the first day of its month, so the month axis shows one labelled tick per month.
            var lSum = new List<ChartValue>();

            // The account is matched by ID and the year by converting ProgramInfo.SelectedYear to
            // int; reading SelectedBankAccount here also runs the getter's fallback rules.
            foreach (var lBalance in ProgramInfo.BankAccountBalances.FindAll(item => item.BankAccountID == SelectedBankAccount.ID && item.Year == Convert.ToInt32(ProgramInfo.SelectedYear)))
                lSum.Add(new ChartValue()
                {
                    YValue = lBalance.Balance,
#pragma warning disable CC0022
                    XValue = new DateTime(lBalance.Year, lBalance.Month, 1)
#pragma warning restore CC0022
                });

            // Without any balances the chart keeps its title and axes but gets no line series.
            if (lSum != null && lSum.Count > 0)
            {
                var lDataseries = new Visifire.Charts.DataSeries { RenderAs = Visifire.Charts.RenderAs.Line };
                lDataseries.DataSource = lSum;
                lDataseries.DataMappings.Add(new Visifire.Charts.DataMapping { MemberName = "XValue", Path = "XValue" });
                lDataseries.DataMappings.Add(new Visifire.Charts.DataMapping { MemberName = "YValue", Path = "YValue" });
                lResultDiagram.Series.Add(lDataseries);
            }

            // Assigning through the property raises the notification, so bound views show the new
            // chart.
            BankAccountChart = lResultDiagram;
        }

        #endregion UpdateComboxBankAccounts

        #region CollectionChanged

        /// <summary>
        /// Every change to the account list re-notifies the four dependent properties; when
        /// bindings read TotalBankAccountBalance again, CurrentBankAccountBalances is rebuilt as
        /// well.
        /// </summary>
        private void BankAcoounts_Changed(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            OnPropertyChanged("BankAccounts");
            OnPropertyChanged("SelectedBankAccount");
            OnPropertyChanged("TotalBankAccountBalance");
            OnPropertyChanged("CurrentBankAccountBalances");
        }

        #endregion CollectionChanged

        #region CheckForUpdates

        /// <summary>
        /// Creates a new update page for each call and starts its search with 0.
        /// </summary>
        private void CheckForUpdates()
        {
            UpdatePage = IUContainer.Resolve<Workspace.UpdatePage>(new ParameterOverride("name", "UpdatePage"), new ParameterOverride("preRender", false));
            // Removing the handler before adding it keeps exactly one subscription on the page.
            UpdatePage.UpdateSearchFinished -= UpdatePage_UpdateSearchFinished;
            UpdatePage.UpdateSearchFinished += UpdatePage_UpdateSearchFinished;
            UpdatePage.RunSearch(0);
        }

        /// <summary>
        /// A null sender is ignored. Otherwise the result is copied into IsNewVersionAvailable, and
        /// the page is disposed when there is no new version.
        /// </summary>
        private void UpdatePage_UpdateSearchFinished(object sender, EventArgs e)
        {
            if (sender == null)
                return;

            IsNewVersionAvailable = UpdatePage.IsNewVersionAvailable;
            if (!IsNewVersionAvailable)
                UpdatePage.Dispose();
        }

        #endregion CheckForUpdates

        #region SwitchUser

        /// <summary>
        /// Returns true only when a different user was loaded; the data reload then runs in the
        /// background.
        /// </summary>
        public bool SwitchUser(object sender)
        {
            if (sender == null || !(sender is User))
                return false;

            var lSenderUser = sender as User;
            if (lSenderUser == null)
                return false;

            // Choosing the user who is already logged in does nothing and returns false.
            if (lSenderUser.ID == ProgramInfo.CurrentUser.ID)
                return false;
            
            using (var lController = IUContainer.Resolve<MultiUser>())
            {
                try
                {
                    // The user is read again by ID with an empty first argument; a null result is
                    // treated as an error and ends up in the catch block.
                    var lUser = lController.GetUserInformation("", lSenderUser.ID);

                    if (lUser == null)
                        throw new Exception(lng.GetValue("MainWindow", "ErrorSwitchUser", "Beim Auslesen der Benutzerinformationen ist ein Fehler aufgetreten."));

                    // A user with a password must pass LoadUser, which gets the localized
                    // wrong-password text; a user without one is set as the current user directly.
                    if (!string.IsNullOrWhiteSpace(lUser.Password))
                    {
                        if (!lController.LoadUser(lUser, lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt.")))
                            return false;
                    }
                    else
                        ProgramInfo.CurrentUser = lUser;

                    // The flag makes the next account list update select the new user's default
                    // account; ReadAll runs as a thread-pool task, so this returns before the data
                    // has been reloaded.
                    _UseDefaultBankAccountAfterUserSwitch = true;
                    Task.Factory.StartNew(() => IUContainer.Resolve<ContentReader>().ReadAll());
                    return true;
                }
                catch (Exception ex)
                {
                    // Errors are shown to the user, wrapped with the class and method name, passed
                    // to the global handler, and reported as false.
                    App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    ex = Common.CreateNewException("Class [MainWindow <- ViewModel], Function [SwitchUser]", ex);
                    App.GlobalExceptionHandler(ex, true);
                    return false;
                }
            }
        }

        #endregion SwitchUser

        #region SwitchWorkspace

        /// <summary>
        /// Only the Bookings workspace is supported; any other value changes nothing and returns
        /// false.
        /// </summary>
        public bool SwitchWorkspace(ProgramSetting.EWorkspace Workspace, Dictionary<string, object> Parameter = null)
        {
            if (Workspace == ProgramSetting.EWorkspace.Bookings)
            {
                WorkspacebuttonClick(WorkspaceButtons.Find(lWrkspcBtn => lWrkspcBtn.Name == "BtnWrkspcBookings"));
                // An optional SelectDate entry is converted with Convert.ToDateTime after the
                // switch, and its year and month go to ProgramInfo.ChangeYearAndMonth. Example: a
                // date in March of year Y calls ChangeYearAndMonth(Y, 3).
                if (Parameter != null && Parameter.ContainsKey("SelectDate")) {
                    ProgramInfo.ChangeYearAndMonth(Convert.ToDateTime(Parameter["SelectDate"]).Year, (byte)Convert.ToDateTime(Parameter["SelectDate"]).Month);
                }
                return true;
            }
            return false;
        }

        #endregion SwitchWorkspace

        #endregion Methods
    }
}
