using DevExpress.Data;
using DevExpress.Xpf.Grid;
using Finanzmanager.Classes;
using Finanzmanager.Classes.Functions;
using Finanzmanager.CustomTypes;
using Finanzmanager.Model;
using Finanzmanager.ViewModel.CategoryStatistic;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using Visifire.Charts;
namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    using System.Collections.Generic;
    /// <summary>
    /// Statistik-Workspace Viewmodel
    /// </summary>
    public partial class Statistic : WorkspaceBase
    {
        #region Private Attribute
        #region Konstanten
        /// <summary>
        /// Wert: Categorien
        /// </summary>
        public const string VG_CATEGORIES = "Categories";
        /// <summary>
        /// Wert: Einnahmen/Ausgaben
        /// </summary>
        public const string VG_REVENUE_EXPENDITURE = "Revenue/Expenditure";
        /// <summary>
        /// Wert: Kontostände
        /// </summary>
        public const string VG_BANK_ACCOUNT_BALANCES = "BankAccountBalances";
        /// <summary>
        /// Wert: Einnahmen
        /// </summary>
        public const string VT_REVENUE = "Revenue";
        /// <summary>
        /// Wert: Ausgaben
        /// </summary>
        public const string VT_EXPENDITURE = "Expenditure";
        /// <summary>
        /// Wert: Einnahmen/Ausgaben
        /// </summary>
        public const string VT_REVENUE_EXPENDITURE = "Revenue/Expenditure";
        #endregion
        /// <summary>
        /// Schutzattribut für StatisticData_PropertyChanged
        /// </summary>
        private bool _PreventEventCheckedChanged = false;
        /// <summary>
        /// Chart für WorkSpace
        /// </summary>
        private Chart _Chart = null;
        /// <summary>
        /// Attribut für die Eigenschaft CategoryStatisticSummary
        /// </summary>
        private Summary _CategoryStatisticSummary = null;
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Nutzer
        /// </summary>
        private ObservableCollection<TreeItem> _TrvUsers = new ObservableCollection<TreeItem>();
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Schlagworte
        /// </summary>
        private ObservableCollection<TreeItem> _TrvTags = new ObservableCollection<TreeItem>();
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Kategorien
        /// </summary>
        private ObservableCollection<TreeItem> _TrvCategories = new ObservableCollection<TreeItem>();
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Kontostände
        /// </summary>
        private ObservableCollection<TreeItem> _TrvBankAccounts = new ObservableCollection<TreeItem>();
        /// <summary>
        /// Attribut für die Eigenschaft CalculateFrom
        /// </summary>
        private DateTime _CalculateFrom = DateTime.Now;
        /// <summary>
        /// Attribut für die Eigenschaft CalculateUntil
        /// </summary>
        private DateTime _CalculateUntil = DateTime.Now;
        /// <summary>
        /// Attribut für die Eigenschaft SelectedValueInterval
        /// </summary>
        private EValueInterval _SelectedValueInterval = default(EValueInterval);
        /// <summary>
        /// Attribut für die Eigenschaft SelectedChartType
        /// </summary>
        private string _SelectedChartType = "Pie";
        /// <summary>
        /// Attribut für die Eigenschaft PreviousSelectedChartType
        /// </summary>
        private string _PreviousSelectedChartType = string.Empty;
        /// <summary>
        /// Attribut für die Eigenschaft SelectedYAxisValueType
        /// </summary>
        private string _SelectedYAxisValueType = "Expenditure";
        /// <summary>
        /// Attribut für die Eigenschaft SelectedYAxisValueGroup
        /// </summary>
        private string _SelectedYAxisValueGroup = "Categories";
        /// <summary>
        /// Attribut für die Eigenschaft ExpendituresAsNegativeValues
        /// </summary>
        private bool _ExpendituresAsNegativeValues = false;
        /// <summary>
        /// Attribut für die Eigenschaft ShowChartLegend
        /// </summary>
        private bool _ShowChartLegend = true;
        /// <summary>
        /// Attribut für die Eigenschaft ShowCategoryDetailsView
        /// </summary>
        private bool _ShowCategoryDetailsView = false;
        /// <summary>
        /// Attribut für die Eigenschaft ShowChartValueLabels
        /// </summary>
        private bool _ShowChartValueLabels = true;
        /// <summary>
        /// Attribut für die Eigenschaft SummarizeCategories
        /// </summary>
        private bool _SummarizeCategories = true;
        /// <summary>
        /// Attribut für Eigenschaft CalculatingInProgess
        /// </summary>
        private bool _CalculatingInProgress = false;
        #region Properties
        /// <summary>
        /// Beinhaltet alle übergebenen Buchungen oder die Buchungen aus der Datenbank (Abhängig von Propertybeginn und Propertyende)
        /// </summary>
        private List<Booking> Basis4Calculation { get; set; }
        /// <summary>
        /// Beinhaltet alle anzuzeigenden Buchungen (Nach Eingrenzung)
        /// </summary>
        public List<Booking> ViewBaseBookings { get; set; }
        /// <summary>
        /// Beinhaltet die Buchungen als Wertebasis
        /// </summary>
        private List<Booking> ValueBaseBookings { get; set; } = new List<Booking>();
        /// <summary>
        /// Liste mit Job-Einträgen für den BackgorundWorker
        /// </summary>
        private List<Action> JobQueue { get; set; } = new List<Action>();
        /// <summary>
        /// Beinhaltet alle berechneten Chart-Werte
        /// </summary>
        private Dictionary<string, List<ChartValue>> ChartValues { get; set; } = new Dictionary<string, List<ChartValue>>();
        /// <summary>
        /// Beinhaltet alle Chart-Titel
        /// </summary>
        private List<ChartTitle> ChartTitles { get; set; } = new List<ChartTitle>();
        #endregion Properties
        #endregion Private Attribute
        #region Constructors and Destructors
        /// <summary>
        /// Konstruktor der Klasse Statistic
        /// </summary>
        /// <param name="name">Übergabeparameter: Bezeichnung der Instanz</param>
        /// <param name="preRender">Übergabeparameter: Flagge für das Vorrendern</param>
        /// <param name="unityContainer">Übergabeparameter: Der Unity-Container</param>
        public Statistic(string name, bool preRender, IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            // The range starts on 1 January of the current year. The end keeps the field default
            // of now, so the default range is the current year up to today.
            _CalculateFrom = new DateTime(DateTime.Now.Year, 1, 1);
            // These static events hold a reference to this instance; nothing shown here
            // unsubscribes them.
            ProgramInfo.RepositoryUpdated += RepositoryUpdated;
            ProgramInfo.PropertyChanged += ProgramInfos_PropertyChanged;
        }
        #endregion Constructors and Destructors
        #region Properties
        /// <summary>
        /// Chart für WorkSpace
        /// </summary>
        public Chart Chart
        {
            get
            {
                return _Chart;
            }
            set
            {
                // Setting the backing field to null is immediately followed by assigning the new
                // value, so the old chart is only released as a reference.
                if (Chart != null)
                {
                    _Chart = null;
                }
                _Chart = value;
                OnPropertyChanged("Chart");
            }
        }
        /// <summary>
        /// Property für Eigenschaft CalculateFrom
        /// </summary>
        public DateTime CalculateFrom
        {
            get { return _CalculateFrom; }
            set
            {
                if (_CalculateFrom != value)
                {
                    // The start is clamped so it never passes CalculateUntil. For example, setting
                    // 1 June while the end is 1 March stores 1 March.
                    _CalculateFrom = ((value <= CalculateUntil) ? value : CalculateUntil);
                    OnPropertyChanged("CalculateFrom");
                }
            }
        }
        /// <summary>
        /// Property für Eigenschaft CalculateUntil
        /// </summary>
        public DateTime CalculateUntil
        {
            get { return _CalculateUntil; }
            set
            {
                if (_CalculateUntil != value)
                {
                    // The end is clamped so it never falls before CalculateFrom. To move the whole
                    // range later, set CalculateUntil first, otherwise the new start is cut back
                    // to the old end.
                    _CalculateUntil = ((value >= CalculateFrom) ? value : CalculateFrom);
                    OnPropertyChanged("CalculateUntil");
                }
            }
        }
        /// <summary>
        /// Property für Eigenschaft CategoryStatisticSummary
        /// </summary>
        public Summary CategoryStatisticSummary
        {
            get { return _CategoryStatisticSummary; }
            set
            {
                _CategoryStatisticSummary = value;
                OnPropertyChanged("CategoryStatisticSummary");
                // A clicked category opens its details, a discarded summary closes them.
                ShowCategoryDetailsView = value != null;
            }
        }
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Kategorien
        /// </summary>
        public ObservableCollection<TreeItem> TrvCategories
        {
            get
            {
                return _TrvCategories;
            }
        }
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Kontostände
        /// </summary>
        public ObservableCollection<TreeItem> TrvBankAccounts
        {
            get
            {
                return _TrvBankAccounts;
            }
        }
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Nutzer
        /// </summary>
        public ObservableCollection<TreeItem> TrvUsers
        {
            get
            {
                return _TrvUsers;
            }
        }
        /// <summary>
        /// Alle enthaltenen Werte -> Gruppe Schlagworte
        /// </summary>
        public ObservableCollection<TreeItem> TrvTags
        {
            get
            {
                return _TrvTags;
            }
        }
        /// <summary>
        /// Property für Eigenschaft CurrencySigns
        /// </summary>
        public string CurrencySigns
        {
            get { return Common.CurrencySigns; }
        }
        /// <summary>
        /// Property für Eigenschaft ValueIntervalTypes
        /// </summary>
        public List<KeyValuePair<EValueInterval, string>> ValueIntervalTypes
        {
            get
            {
                return
                    new List<KeyValuePair<EValueInterval, string>>() {
                        new KeyValuePair<EValueInterval, string>(EValueInterval.Year, lng.GetValue("Statistic", "IntervallYear", "Jahr")),
                        new KeyValuePair<EValueInterval, string>(EValueInterval.Quarter, lng.GetValue("Statistic", "IntervallQuarter", "Quartal")),
                        new KeyValuePair<EValueInterval, string>(EValueInterval.Month, lng.GetValue("Statistic", "IntervallMonth", "Monat"))
                    };
            }
        }
        /// <summary>
        /// Property für Eigenschaft SelectedValueInterval
        /// </summary>
        public EValueInterval SelectedValueInterval
        {
            get { return _SelectedValueInterval; }
            set
            {
                if (_SelectedValueInterval == value) { return; }
                _SelectedValueInterval = value;
                OnPropertyChanged("SelectedValueInterval");
            }
        }
        /// <summary>
        /// Property für Eigenschaft SelectedChartType
        /// </summary>
        public string SelectedChartType
        {
            get
            {
                // A null value, for example from a cleared binding, falls back to the first entry
                // of ChartTypes, which is "Column".
                if (_SelectedChartType == null)
                {
                    _SelectedChartType = ChartTypes.First().Key;
                }
                return _SelectedChartType;
            }
            set
            {
                if (_SelectedChartType == value) { return; }
                // The previous value is remembered only on a real change, so setting the same
                // value again does not overwrite it.
                _PreviousSelectedChartType = _SelectedChartType;
                _SelectedChartType = value;
                OnPropertyChanged("SelectedChartType");
            }
        }
        /// <summary>
        /// Property für Eigenschaft ChartTypes
        /// </summary>
        public List<KeyValuePair<string, string>> ChartTypes
        {
            get
            {
                return
                    new List<KeyValuePair<string, string>>() {
                        new KeyValuePair<string, string>("Column", lng.GetValue("Statistic", "ColumnChart", "Balken")),
                        new KeyValuePair<string, string>("Line", lng.GetValue("Statistic", "LineChart", "Linen")),
                        new KeyValuePair<string, string>("Pie", lng.GetValue("Statistic", "PieChart", "Kreis")),
                        new KeyValuePair<string, string>("StackedColumn", lng.GetValue("Statistic", "StackedColumnChart", "Balken (gestapelt)"))
                    };
            }
        }
        /// <summary>
        /// Property für Eigenschaft YAxisValueTypes
        /// </summary>
        public List<KeyValuePair<string, string>> YAxisValueTypes
        {
            get
            {
                return
                    new List<KeyValuePair<string, string>>() {
                        new KeyValuePair<string, string>(VT_REVENUE, lng.GetValue("Global", "LabelRevenue", "Einnahmen")),
                        new KeyValuePair<string, string>(VT_EXPENDITURE, lng.GetValue("Global", "LabelExpenditure", "Ausgaben")),
                        new KeyValuePair<string, string>(VT_REVENUE_EXPENDITURE, lng.GetValue("Statistic", "RevenueExpenditure", "Einnahmen u. Ausgaben"))
                    };
            }
        }
        /// <summary>
        /// Property für Eigenschaft YAxisValueGroups
        /// </summary>
        public List<KeyValuePair<string, string>> YAxisValueGroups
        {
            get
            {
                return
                    new List<KeyValuePair<string, string>>() {
                        new KeyValuePair<string, string>(VG_REVENUE_EXPENDITURE, lng.GetValue("Statistic", "ValueGroupRevenueExpenditures", "Einnahmen/Ausgaben")),
                        new KeyValuePair<string, string>(VG_CATEGORIES, lng.GetValue("Statistic", "ValueGroupCategories", "Kategorien")),
                        new KeyValuePair<string, string>(VG_BANK_ACCOUNT_BALANCES, lng.GetValue("Statistic", "ValueGroupBankAccountBalances", "Kontostände"))
                    };
            }
        }
        /// <summary>
        /// Property für Eigenschaft SelectedYAxisValueType
        /// </summary>
        public string SelectedYAxisValueType
        {
            get { return _SelectedYAxisValueType; }
            set
            {
                if (_SelectedYAxisValueType == value) { return; }
                _SelectedYAxisValueType = value;
                OnPropertyChanged("SelectedYAxisValueType");
            }
        }
        /// <summary>
        /// Property für Eigenschaft SelectedYAxisValueGroup
        /// </summary>
        public string SelectedYAxisValueGroup
        {
            get { return _SelectedYAxisValueGroup; }
            set
            {
                if (_SelectedYAxisValueGroup == value) { return; }
                _SelectedYAxisValueGroup = value;
                OnPropertyChanged("SelectedYAxisValueGroup");
                // When the value group changes, the summary of the previous group is discarded, so
                // it is not shown with data of another group.
                if (CategoryStatisticSummary != null)
                {
                    CategoryStatisticSummary = null;
                }
            }
        }
        /// <summary>
        /// Property für Eigenschaft ExpendituresAsNegativeValues
        /// </summary>
        public bool ExpendituresAsNegativeValues
        {
            get { return _ExpendituresAsNegativeValues; }
            set
            {
                if (_ExpendituresAsNegativeValues == value) { return; }
                _ExpendituresAsNegativeValues = value;
                OnPropertyChanged("ExpendituresAsNegativeValues");
            }
        }
        /// <summary>
        /// Property für Eigenschaft AutoHidePanels
        /// </summary>
        public bool AutoHidePanels
        {
            get
            {
                return ProgramSetting.InitialAutoHide;
            }
            set
            {
                // Writes the setting to the settings XML before updating it in memory. No change
                // notification is raised here.
                WriteValueToXml(@"Finanzmanager/Settings/View/Statistic", "InitialAutoHide", value.ToString());
                ProgramSetting.InitialAutoHide = value;
            }
        }
        /// <summary>
        /// Property für Eigenschaft SummarizeCategories
        /// </summary>
        public bool SummarizeCategories
        {
            get { return _SummarizeCategories; }
            set
            {
                if (_SummarizeCategories == value) { return; }
                _SummarizeCategories = value;
                OnPropertyChanged("SummarizeCategories");
            }
        }
        /// <summary>
        /// Property für Eigenschaft ShowChartValueLabel
        /// </summary>
        public bool ShowChartValueLabels
        {
            get { return _ShowChartValueLabels; }
            set
            {
                if (_ShowChartValueLabels == value) { return; }
                _ShowChartValueLabels = value;
                OnPropertyChanged("ShowChartValueLabels");
            }
        }
        /// <summary>
        /// Property für Eigenschaft ShowChartLengend
        /// </summary>
        public bool ShowChartLegend
        {
            get { return _ShowChartLegend; }
            set
            {
                if (_ShowChartLegend == value) { return; }
                _ShowChartLegend = value;
                OnPropertyChanged("ShowChartLegend");
            }
        }
        /// <summary>
        /// Property für Eigenschaft ShowCategoryDetailsView: the view shows the details of
        /// CategoryStatisticSummary while this is true.
        /// </summary>
        public bool ShowCategoryDetailsView
        {
            get { return _ShowCategoryDetailsView; }
            set
            {
                if (_ShowCategoryDetailsView == value) { return; }
                _ShowCategoryDetailsView = value;
                OnPropertyChanged("ShowCategoryDetailsView");
            }
        }
        #endregion Properties
        #region Methods
        /// <summary>
        /// Methode für die Ausführung bzw. anlegen der Jobs für den BackgroundWorker
        /// </summary>
        /// <param name="Job">Übergabeparameter: Auszuführende Aktion</param>
        /// <param name="JobParam">Übergabeparameter: Hinzugehörige Parameter</param>
        private void ExecuteWorker(EWorkerJob Job, List<EWorkerJobParam> JobParam = null)
        {
            // While a calculation is running, a call from any thread is only queued instead of
            // started. When nothing is running, the busy flag is claimed and a task starts
            // immediately.
            bool queued;
            lock (JobQueue)
            {
                queued = _CalculatingInProgress;
                if (queued)
                {
                    JobQueue.Add(delegate { WorkerDoWork(Job, JobParam); });
                }
                _CalculatingInProgress = true;
            }
            if (!queued)
            {
                // Only the immediate path replaces a null parameter list; a queued job keeps null,
                // which WorkerDoWork handles through its own null check.
                if (JobParam == null)
                {
                    JobParam = new List<EWorkerJobParam>();
                }
                WorkerDoWork(Job, JobParam);
            }
        }
        /// <summary>
        /// Methode für das Ausführen der Aktionen
        /// </summary>
        /// <param name="Job">Übergabeparameter: Auszuführende Aktion</param>
        /// <param name="JobParameters">Übergabeparameter: Hinzugehörige Parameter</param>
        private void WorkerDoWork(EWorkerJob Job, List<EWorkerJobParam> JobParameters)
        {
            // Runs the whole job chain on a thread-pool task, so every step inside, including the
            // chart creation calls, runs off the UI thread; only the title update in DrawChart and
            // the queued follow-up job are marshalled back through the dispatcher.
            bool released = false;
            Task.Factory.StartNew(delegate
            {
                try
                {
                    // Without loaded bookings, any request at or below BookingBasis is moved up to
                    // BookingBasis, so the bookings are loaded before calculation and drawing.
                    // Requests above BookingBasis already pass through it on the way down.
                    if (Basis4Calculation == null || Basis4Calculation.Count <= 0)
                    {
                        // Relies on BookingBasis having a larger enum value than Calculate and
                        // DrawChart, so starting here runs both afterwards.
                        if (Job <= EWorkerJob.BookingBasis)
                        {
                            Job = EWorkerJob.BookingBasis;
                        }
                    }
                    bool initialSelectTreeItems = ((JobParameters != null) && JobParameters.Contains(EWorkerJobParam.InitialSelectTreeItems));
                    EWorkerJob CJob = Job;
                    // Walks the EWorkerJob values from the requested job downward, so a job also
                    // runs every job with a smaller enum value; the declaration order of
                    // EWorkerJob therefore defines which steps follow which.
                    while (CJob >= Enum.GetValues(typeof(EWorkerJob)).Cast<EWorkerJob>().Min())
                    {
                        // A newer request is waiting, so this chain stops between steps; the
                        // continuation below then starts only that newest request.
                        if (JobQueue.Count > 0)
                        {
                            return;
                        }
                        switch (CJob)
                        {
                            case EWorkerJob.CreateBankAccountTreeView:
                                CreateBankAccountTreeView(initialSelectTreeItems);
                                break;
                            case EWorkerJob.CreateCategoryTreeView:
                                CreateCategoriesTreeView(initialSelectTreeItems);
                                break;
                            case EWorkerJob.CreateUserTreeView:
                                CreateUsersTreeView(initialSelectTreeItems);
                                break;
                            case EWorkerJob.CreateTagTreeView:
                                CreateTagTreeView();
                                break;
                            case EWorkerJob.BookingBasis:
                                Basis4Calculation = GetBookingBasis();
                                break;
                            case EWorkerJob.Calculate:
                                CalculateChartValues();
                                break;
                            case EWorkerJob.DrawChart:
                                DrawChart();
                                break;
                        }
                        //Den nächst folgende Job ermitteln anhand der Enumerations Werte
                        CJob = Enum.GetValues(typeof(EWorkerJob)).Cast<EWorkerJob>()
                            .Where(lJob => lJob < CJob).OrderByDescending(lJob => lJob).
                            FirstOrDefault(lJob => lJob <= CJob);
                    }
                }
                catch (Exception ex)
                {
                    // The error is shown to the user first and then handed to the global handler
                    // with the same localized text, with the exception attached.
                    App.ShowMsgBox(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    App.GlobalExceptionHandler(Common.CreateNewException(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten."), ex), true);
                }
                finally
                {
                    // Resets the busy flag on every exit path when no newer work is queued;
                    // otherwise the flag stays set until the continuation starts the queued job.
                    lock (JobQueue)
                    {
                        if (JobQueue.Count == 0)
                        {
                            _CalculatingInProgress = false;
                            released = true;
                        }
                    }
                }
            }).ContinueWith(delegate(Task o)
            {
                // Runs after the task ends, including after an early return or an exception. Only
                // the last queued request is kept and the others are discarded, so the newest
                // settings win.
                if (!released && JobQueue.Count > 0)
                {
                    lock (JobQueue)
                    {
                        try
                        {
                            Action JobDelegate = JobQueue.Last();
                            JobQueue.Clear();
                            if (JobDelegate != null)
                            {
                                // The busy flag is still set, so UI calls made between now and
                                // the queued job's start keep being queued rather than starting
                                // parallel tasks.
                                // The queued delegate calls WorkerDoWork, which starts a new task;
                                // BeginInvoke only places that start on the UI thread.
                                Application.Current.Dispatcher.BeginInvoke(JobDelegate);
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            });
        }
        /// <summary>
        /// Methode für Initialisierung
        /// </summary>
        private void Initialize()
        {
            // Does nothing during application startup; then no background job is started and no
            // PropertyChanged handler is attached here.
            if (ProgramInfo.IsApplicationOnStartup) { return; }
            // DoAll with InitialSelectTreeItems fills the trees with their initial selection
            // before calculating and drawing.
            ExecuteWorker(EWorkerJob.DoAll, new List<EWorkerJobParam>() { EWorkerJobParam.InitialSelectTreeItems });
            // Removing before adding keeps exactly one subscription when Initialize runs more than
            // once.
            PropertyChanged -= Statistic_PropertyChanged;
            PropertyChanged += Statistic_PropertyChanged;
        }
        /// <summary>
        /// Methode für das Zeichnen des Charts
        /// </summary>
        private void DrawChart()
        {
            foreach (string iCValKey in ChartValues.Keys)
            {
                foreach (ChartValue iChartValue in ChartValues[iCValKey])
                {
                    // Pie values keep their sign as calculated, because a pie chart cannot show
                    // negative slices.
                    if (string.Equals(SelectedChartType, "Pie"))
                    {
                        continue;
                    }
                    // Brings the second Y value to the sign the setting asks for. For example,
                    // Y2Value 120 with ExpendituresAsNegativeValues set becomes -120, and -120
                    // without the setting becomes 120. Zero is left unchanged.
                    if (ExpendituresAsNegativeValues && iChartValue.Y2Value > 0 || !ExpendituresAsNegativeValues && iChartValue.Y2Value < 0)
                    {
                        iChartValue.Y2Value *= -1;
                    }
                }
            }
            switch (SelectedChartType)
            {
                case "Column":
                case "StackedColumn":
                    // Column and StackedColumn share one builder; the flag is true only for
                    // StackedColumn.
                    CreateColumnChart(Convert.ToBoolean(string.Equals(SelectedChartType, "StackedColumn")));
                    break;
                case "Pie":
                    CreatePieChart();
                    break;
                case "Line":
                    CreateLineChart();
                    break;
            }
            // Chart titles are Visifire UI elements, so they are rebuilt on the dispatcher. If
            // Chart is still null, the titles are skipped.
            Application.Current.Dispatcher.BeginInvoke(new Action(delegate
            {
                if (Chart != null)
                {
                    // Clears the old titles first, so repeated drawing does not stack duplicate
                    // titles.
                    Chart.Titles.Clear();
                    ChartTitles.ForEach(delegate (ChartTitle lTitle)
                   {
                       Chart.Titles.Add(new Visifire.Charts.Title()
                       {
                           Text = lTitle.Text,
                           FontSize = (double)lTitle.FontSize,
                           FontWeight = lTitle.FontWeight,
                           FontColor = lTitle.SolidColorBrush
                       });
                   });
                }
            }));
        }
        #endregion Methods
    }
}
