/*
 * Builds a multi-part financial report from the stored bookings and shows it in a preview window.
 * At construction, three trees are built on pool threads: report settings, categories with tags,
 * and bank accounts. Many private properties read checked items from these trees on demand. The
 * Create command starts a fresh BackgroundWorker, which filters bookings by date range, user,
 * category, tag and account, then turns each reported year and selected option into an XML data
 * document loaded into a DevExpress report. The reports are merged into the first one's pages, and
 * the completion handler opens the preview and disposes the merged report when the window closes.
 */
using Finanzmanager.CustomTypes;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities.CustomTypes;

using Microsoft.Practices.Unity;

using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Xml;
using System.Xml.Linq;

namespace Finanzmanager.ViewModel.Window
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// View model of the report window. Its state is the three tree collections, the date range,
    /// the title and two progress counters. All report building happens in CreateReport on a
    /// BackgroundWorker, and the finished report is handed back through the worker's Result.
    /// </summary>
    public class Report : ViewModelBase
    {
        /// <summary>
        /// Replaced with a new worker for every run in CommandFired. The XML builders call
        /// BGW.ReportProgress on whatever instance this field holds, so during a run it must point
        /// at the running worker. The first instance only serves the Create command's can-execute
        /// check before any run.
        /// </summary>
        private BackgroundWorker BGW = new BackgroundWorker();

        /// <summary>
        /// A plain List, so the view sees a new tree only when the whole list is swapped through
        /// the TrvSettings setter. CreateSettingsTreeView does that once the tree is complete. Most
        /// settings readers index element 0, the single settings root.
        /// </summary>
        private List<Finanzmanager.ViewModel.Control.TreeItem> _TrvSettings = new List<Finanzmanager.ViewModel.Control.TreeItem>();

        /// <summary>
        /// Element 0 is the category root, whose children are main categories with subcategories
        /// below them. Element 1 is the tag root, which exists only with a valid licence.
        /// FilterBookingsByHashtags checks Count &gt; 1 before it touches element 1.
        /// </summary>
        private ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem> _TrvCategories = new ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem>();

        /// <summary>
        /// Holds one root item: the per-user account groups sit below it, and below them the
        /// accounts, the inactive group and the "without bank account" pseudo-account.
        /// </summary>
        private ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem> _TrvBankAccounts = new ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem>();

        /// <summary>
        /// Number of progress ticks a run is expected to report. BGW_DoWork resets it to 0, and
        /// CreateReport adds months + 1 for each reported year.
        /// </summary>
        private int _ReportProgressMax;

        /// <summary>
        /// Starts true because every category tree item is created checked.
        /// </summary>
        private bool _SelectAllCategories = true;

        /// <summary>
        /// Defaults to 1 January of the current year, and CalculateUntil defaults to the current
        /// moment. The booking filter compares only calendar dates, so the time of day in
        /// CalculateUntil does not narrow the range.
        /// </summary>
        private DateTime _CalculateFrom = new DateTime(DateTime.Now.Year, 1, 1);

        private DateTime _CalculateUntil = DateTime.Now;

        /// <summary>
        /// -1 marks "no run in progress". BGW_DoWork and BGW_RunWorkerCompleted both reset to it,
        /// and each progress tick adds one.
        /// </summary>
        private int _ReportProgress = -1;

        /// <summary>
        /// Read from the worker thread by many settings properties while a report is being built,
        /// and replaced once by CreateSettingsTreeView on a pool thread.
        /// </summary>
        public List<Finanzmanager.ViewModel.Control.TreeItem> TrvSettings
        {
            get { return _TrvSettings; }
            set { _TrvSettings = value; OnPropertyChanged("TrvSettings"); }
        }

        public ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem> TrvCategories
        {
            get { return _TrvCategories; }
            set { _TrvCategories = value; OnPropertyChanged("TrvCategories"); }
        }

        /// <summary>
        /// Upper bound for the progress display. It is 0 outside a run and grows during
        /// CreateReport's month loop before any ticks are reported.
        /// </summary>
        public int ReportProgressMax
        {
            get { return _ReportProgressMax; }
            set { _ReportProgressMax = value; OnPropertyChanged("ReportProgressMax"); }
        }

        /// <summary>
        /// Incremented only by BGW_ProgressChanged. Because it starts at -1, the first tick brings
        /// it to 0.
        /// </summary>
        public int ReportProgress
        {
            get { return _ReportProgress; }
            set { _ReportProgress = value; OnPropertyChanged("ReportProgress"); }
        }

        /// <summary>
        /// Searches TrvSettings for the item tagged "ChartForEachMonth". It is false when no such
        /// item exists, for example before the settings tree has been built. When true, each
        /// category bar chart is split into one chart per reported month.
        /// </summary>
        public bool CategoryChartForEachMonth
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "ChartForEachMonth", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value;
            }
        }

        /// <summary>
        /// Setting the value checks or unchecks the top-level items of both category trees and
        /// their direct children together.
        /// </summary>
        public bool SelectAllCategories
        {
            get { return _SelectAllCategories; }
            set
            {
                _SelectAllCategories = value;

                // Checking all or none also sets the direct children of each root node.
                if (TrvCategories != null)
                {
                    TrvCategories.ForEach(lTreeItem =>
                    {
                        lTreeItem.IsChecked = value;
                        lTreeItem.Children.ForEach(lChildTreeItem => lChildTreeItem.IsChecked = value);
                    });
                }
            }
        }

        /// <summary>
        /// Read by CreateReport for the selected account IDs. The tree is rebuilt only when
        /// CreateBankAccountTreeView runs.
        /// </summary>
        public ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem> TrvBankAccounts
        {
            get { return _TrvBankAccounts; }
            set { _TrvBankAccounts = value; OnPropertyChanged("TrvBankAccounts"); }
        }

        /// <summary>
        /// Clamping example: with Until at 1 February, setting From to 1 March stores 1 February.
        /// The change test compares the raw value with the old one, so a clamped value still raises
        /// PropertyChanged.
        /// </summary>
        public DateTime CalculateFrom
        {
            get { return _CalculateFrom; }
            set
            {
                if (_CalculateFrom != value)
                {
                    // From is clamped so it never moves past Until.
                    _CalculateFrom = value <= CalculateUntil ? value : CalculateUntil;

                    OnPropertyChanged("CalculateFrom");
                }
            }
        }

        /// <summary>
        /// Clamping example: with From at 1 March, setting Until to 1 February stores 1 March.
        /// Because each setter clamps against the other, moving the range forward past Until means
        /// setting Until first.
        /// </summary>
        public DateTime CalculateUntil
        {
            get { return _CalculateUntil; }
            set
            {
                if (_CalculateUntil != value)
                {
                    // Until is clamped so it never moves before From.
                    _CalculateUntil = value >= CalculateFrom ? value : CalculateFrom;

                    OnPropertyChanged("CalculateUntil");
                }
            }
        }

        /// <summary>
        /// Free text for the report's display name. GetReportTitle substitutes ReportTitleNullValue
        /// when it is null, empty or only whitespace.
        /// </summary>
        public string ReportTitle { get; set; }

        public string ReportTitleNullValue => "FinanzmanagerV8 Report";

        /// <summary>
        /// Expression-bodied, so every access builds a new dictionary with fresh language lookups.
        /// The keys are the tags given to the column tree items and returned by GetSelectedColumns.
        /// The values are the captions shown in the tree.
        /// </summary>
        private Dictionary<string, string> AvailableColumns => new Dictionary<string, string>
        {
            {"ColumnDate", lng.GetValue("Global", "ColumnDate", "Datum") },
            {"ColumnAccount", lng.GetValue("Global", "ColumnAccount", "Konto") },
            {"ColumnAmount", lng.GetValue("Global", "ColumnAmount", "Betrag") },
            {"ColumnCategory", lng.GetValue("Global", "ColumnCategory", "Kategorie") },
            {"ColumnPurpose",  lng.GetValue("Global", "ColumnPurpose", "Verwendungszweck") },
            {"ColumnNotice",  lng.GetValue("Global", "ColumnNotice", "Notiz") }
        };

        /// <summary>
        /// When true, category charts keep main and subcategories apart. CreateReport and
        /// GetLineChartReportXml use the negation as their "summarize" flag.
        /// </summary>
        private bool DoNotSummarizeCategories
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "DoNotSummarizeCategories", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value ? true : false;
            }
        }

        /// <summary>
        /// Read once into a local by CreateReport for the XML builder, and read again by
        /// GetBarChartReportModel when it picks the report class for each chart.
        /// </summary>
        private bool UseStackedBarChart
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "StackedCategories", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value ? true : false;
            }
        }

        /// <summary>
        /// The bar chart item is created checked in CreateSettingsTreeView, so bar charts are
        /// produced unless the user unchecks them.
        /// </summary>
        private bool UseBarChart
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "BarChartCategories", TrvSettings, true);
                // Bar chart defaults to on when its item has no checked state.
                return lItem != null ? lItem.IsChecked.HasValue ? lItem.IsChecked.Value : true : false;
            }
        }

        /// <summary>
        /// The line chart item is created without an explicit checked state. Line charts are
        /// produced only when it is checked.
        /// </summary>
        private bool UseLineChart
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "LineChartCategories", TrvSettings, true);
                return lItem != null ? lItem.IsChecked.Value ? true : false : false;
            }
        }

        /// <summary>
        /// When true, both chart builders order their chart values by category name. Otherwise they
        /// keep the order in which the groups were first formed.
        /// </summary>
        private bool UseAlphabeticSorting4Categories
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "AlphabeticSorting", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value ? true : false;
            }
        }

        /// <summary>
        /// When false, the booking overview case drops offset bookings from the year's list before
        /// writing the XML.
        /// </summary>
        private bool BookingsOverviewShowOffsetBookings
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "BookingsOverviewShowOffsetBookings", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value ? true : false;
            }
        }

        /// <summary>
        /// When false, every booking row is written with the colour #000000. When true, the
        /// program's revenue and expenditure colours are used.
        /// </summary>
        private bool BookingsOverviewUseColors
        {
            get
            {
                var lItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", "BookingsOverviewUseColors", TrvSettings, true);
                return lItem != null && lItem.IsChecked.Value ? true : false;
            }
        }

        /// <summary>
        /// The base class receives the window name and the container. IUContainer later resolves
        /// the data access object from that container.
        /// </summary>
        public Report(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            Initialize();
        }

        private void Initialize()
        {
            // The commands are created before the trees, so the Create button exists even while
            // the trees are still being filled.
            CreateCommands();

            // The three trees are built on pool threads. Their collections are filled there, not
            // on the UI thread.
            _ = Task.Factory.StartNew(() => CreateCategoryTreeView());
            // Nothing waits for these tasks. CreateReport reads TrvSettings[0] and
            // TrvCategories[0], which exist only after the settings and category builders have
            // finished.
            _ = Task.Factory.StartNew(() => CreateSettingsTreeView());
            _ = Task.Factory.StartNew(() => CreateBankAccountTreeView());
        }

        /// <summary>
        /// Registers the Create button and the hashtag edit command. Create's can-execute check is
        /// re-evaluated against whichever worker BGW currently holds.
        /// </summary>
        private void CreateCommands()
        {
            // Clearing first lets a repeated call rebuild the set instead of adding a second entry
            // under the same key.
            Commands.Clear();

            // Create is enabled only while no worker is busy, which prevents overlapping runs.
            Commands.Add("BtnCreate", new Utilities.CustomTypes.Command("BtnCreate", lng.GetValue("Global", "BtnCreate", "Erstellen"), new RelayCommand(CommandFired, o => BGW != null && !BGW.IsBusy)));
            // The edit command passes its parameter straight to ChangeHashtagAction. That method
            // acts only on a two-item list of an action string and a tree item.
            Commands.Add("ChangeHashtagAction", new Utilities.CustomTypes.Command(this, lng.GetValue("Global", "Edit", "Bearbeiten"), new RelayCommand(this.ChangeHashtagAction)));
        }

        /// <summary>
        /// The parameter is the command name string. A null parameter, or any name other than
        /// "BtnCreate", does nothing.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null) { return; }

            switch (Parameter.ToString())
            {
                case "BtnCreate":

                    // A new worker per run keeps the handlers from being attached more than once.
                    BGW = new BackgroundWorker();

                    BGW.DoWork += new DoWorkEventHandler(BGW_DoWork);
                    BGW.ProgressChanged += new ProgressChangedEventHandler(BGW_ProgressChanged);
                    BGW.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BGW_RunWorkerCompleted);
                    // Progress reporting must be enabled before RunWorkerAsync. Otherwise the
                    // ReportProgress calls in the XML builders throw InvalidOperationException.
                    BGW.WorkerReportsProgress = true;
                    BGW.WorkerSupportsCancellation = true;

                    // Returns at once. CreateReport runs in BGW_DoWork on a pool thread, and the
                    // preview opens in BGW_RunWorkerCompleted.
                    BGW.RunWorkerAsync();

                    break;
            }
        }

        /// <summary>
        /// Serializes the XDocument to text and lets DataSet.ReadXml build tables from it. Tables
        /// come from an inline schema when the template carries one, otherwise from the element
        /// nesting. The report classes bind to the resulting tables.
        /// </summary>
        private DataSet GetDataSet(XDocument XDocument)
        {
            try
            {
                DataSet DataSet = new DataSet();
                // The reader works over an in-memory string copy of the document, so later changes
                // to the XDocument do not reach this DataSet.
                XmlReader XmlReader = XmlReader.Create(new StringReader(XDocument.ToString()));

                DataSet.ReadXml(XmlReader);

                return DataSet;
            }
            catch (Exception ex)
            {
                // Any read failure is wrapped with a fixed message and rethrown, so it reaches
                // CreateReport's catch block and no preview opens.
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Error in function [GetXmlReader]", ex);
            }
        }

        /// <summary>
        /// Example: a title of three spaces passes the whitespace test and returns
        /// ReportTitleNullValue. A title such as "Q1" is returned as is.
        /// </summary>
        private string GetReportTitle()
        {
            if (string.IsNullOrEmpty(ReportTitle) || string.IsNullOrWhiteSpace(ReportTitle))
            {
                return ReportTitleNullValue;
            }

            return ReportTitle;
        }

        #region BGW Methods

        /// <summary>
        /// Runs on a pool thread. Both counters are reset so that a new run starts from 0 of 0,
        /// whatever the last run left behind.
        /// </summary>
        private void BGW_DoWork(object sender, DoWorkEventArgs e)
        {
            // The maximum starts at 0 and grows in CreateReport. Progress starts at -1.
            ReportProgressMax = 0;
            ReportProgress = -1;

            // CreateReport either sets e.Cancel after showing a message or puts the merged report
            // into e.Result. On an exception it does neither.
            CreateReport(e);
        }

        /// <summary>
        /// The BackgroundWorker raises this on the synchronization context it was started from.
        /// </summary>
        private void BGW_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // The percentage is ignored, and each ReportProgress call counts as one step.
            ReportProgress++;
        }

        /// <summary>
        /// Both counters go back to their idle values before anything else, so the progress display
        /// clears whether the run was cancelled, failed or succeeded.
        /// </summary>
        private void BGW_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            ReportProgressMax = 0;
            ReportProgress = -1;

            // Cancelled runs have already shown a message and produce no preview.
            if (e.Cancelled) { return; }

            // Result stays null when an exception was caught or no report was produced, and then
            // no window opens.
            if (e.Result != null && e.Result is DevExpress.XtraReports.UI.XtraReport)
            {
                // The preview takes the merged report as its Model. The licence flag is passed on
                // to the window.
                var WindowToShow = new Finanzmanager.View.Window.DocumentPreview() { Model = e.Result, HasValidLicense = ProgramSetting.HasValidLicense };

                WindowToShow.Closed += ClosingEvent;
                // Show is not modal, so several previews can be open at once, each owning its own
                // merged report.
                WindowToShow.Show();
            }

            // When the preview closes, the handler detaches, disposes the merged report and clears
            // the model.
            void ClosingEvent(object lo, EventArgs le)
            {
                // Detaching the handler, disposing the report and clearing Model let the report
                // and its pages be released once the window is gone.
                if (lo is Finanzmanager.View.Window.DocumentPreview)
                {
                    ((Finanzmanager.View.Window.DocumentPreview)lo).Closed -= ClosingEvent;
                    ((DevExpress.XtraReports.UI.XtraReport)((Finanzmanager.View.Window.DocumentPreview)lo).Model).Dispose();
                    ((Finanzmanager.View.Window.DocumentPreview)lo).Model = null;
                }
            }
        }

        #endregion BGW Methods

        /// <summary>
        /// Filters the bookings, builds one or more DevExpress reports per reported year and
        /// option, and merges them. Validation failures set e.Cancel after showing a message.
        /// Success puts the merged report into e.Result. Every exception is sent to the global
        /// handler and leaves Result unset.
        /// </summary>
        private void CreateReport(DoWorkEventArgs e)
        {
            try
            {
                // The options come back ordered by their priority, and the column tags say which
                // booking overview columns are visible. Both are read once per run.
                var SelectedOptions = GetSelectedOptions();
                var SelectedColumns = GetSelectedColumns();
                Dictionary<int, List<int>> ReportMonths = new Dictionary<int, List<int>>();
                // Checked account IDs, gathered recursively. The true argument keeps the negative
                // "without bank account" ID of -3.
                var SelectedBankAccounts = GetSelectedTreeItemsTagValue<int>(TrvBankAccounts, true);
                // These settings are copied into locals once per run. Every chart of this run then
                // uses the same summarize and stacked flags.
                var EachSelectedCategoryOneChart = !DoNotSummarizeCategories;
                var UseStackedBarChart = this.UseStackedBarChart;

                // The setters of CalculateFrom and CalculateUntil already keep From at or before
                // Until, so this branch guards only against values set by other means.
                if (CalculateFrom > CalculateUntil)
                {
                    App.ShowMsgBox(lng.GetValue("Report", "InvalidReportRange", "Der Auswertungszeitraum ist ungültig!"),
                                   MessageBoxButton.OK,
                                   MessageBoxImage.Exclamation);

                    // Setting Cancel makes RunWorkerCompleted see Cancelled, so it returns without
                    // opening a preview.
                    e.Cancel = true;
                    return;
                }

                // This builds the month list per year. For example, 15.11.2023 to 10.02.2024 gives
                // 2023:[11,12] and 2024:[1,2]. ReportProgressMax becomes (2+1)+(2+1)=6: one tick
                // per month from the booking overview and one from the annual report.
                for (int ReportYear = CalculateFrom.Year; ReportYear <= CalculateUntil.Year; ReportYear++)
                {
                    // Collects the reported months of one year. Its count is used both for the
                    // progress maximum and for the later per-year filter.
                    var Months = new List<int>();

                    // The first year starts at the From month and the last year ends at the Until
                    // month. Years in between cover 1 to 12.
                    for (int Month = ReportYear == CalculateFrom.Year ? CalculateFrom.Month : 1; Month <= (ReportYear == CalculateUntil.Year ? CalculateUntil.Month : 12); Month++)
                    {
                        Months.Add(Month);
                    }

                    // Only a year that has at least one month gets an entry in ReportMonths.
                    if (Months.Count > 0)
                    {
                        ReportProgressMax += Months.Count + 1;
                        // Years are added from CalculateFrom.Year upward, so each year key is
                        // added only once.
                        ReportMonths.Add(ReportYear, Months);
                    }
                }

                // A run with no checked account or no checked option stops with a message and
                // e.Cancel. The account check comes first.
                if (SelectedBankAccounts != null && SelectedBankAccounts.Count > 0)
                {
                    if (SelectedOptions.Count > 0)
                    {
                        List<DevExpress.XtraReports.UI.XtraReport> ReportsForPreview = new List<DevExpress.XtraReports.UI.XtraReport>();
                        // Loads every booking through the data access object resolved from the
                        // container. All filtering after this happens in memory.
                        var Bookings = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.GetAll(false);
                        List<Booking> FilteredBookings = new List<Booking>();

                        // TrvCategories[0] is the category root from CreateCategoryTreeView, and
                        // its children are the major categories.
                        var SelectedCategories = GetSelectedCategories(TrvCategories[0].Children.ToList());

                        // Both ends are inclusive and use the calendar dates of From and Until.
                        FilteredBookings = Bookings.FindAll(lBooking => lBooking.Date <= CalculateUntil.Date && lBooking.Date >= CalculateFrom.Date);
                        // Bookings without a user, or belonging to another user, are dropped. The
                        // user filter runs before the category and account filters.
                        FilteredBookings = FilteredBookings.FindAll(lBooking => lBooking.User != null && lBooking.User.ID == ProgramInfo.CurrentUser.ID);
                        // Split bookings pass here whatever their own category is. Their entries
                        // are filtered by category at line 388.
                        FilteredBookings = FilteredBookings.FindAll(lBooking => lBooking.IsSplitBooking || (lBooking.Category != null && SelectedCategories.Contains(lBooking.Category)));
                        // The hashtag filter runs after the user filter and before the account
                        // filter. See FilterBookingsByHashtags for include and exclude behaviour.
                        FilteredBookings = FilterBookingsByHashtags(FilteredBookings);
                        // -3 is the ID of the "without bank account" tree item. Bookings with no
                        // account are kept only when that item is checked. Bookings with only an
                        // offset account are kept when that offset account is selected.
                        FilteredBookings = FilteredBookings.FindAll(lBooking => (lBooking.BankAccount == null && SelectedBankAccounts.Contains(-3))
                                                    || (lBooking.BankAccount != null && SelectedBankAccounts.Contains(lBooking.BankAccount.ID))
                                                    || (lBooking.OffsetBankAccount != null && SelectedBankAccounts.Contains(lBooking.OffsetBankAccount.ID) && lBooking.BankAccount == null)
                                                    || (lBooking.BankAccount != null && SelectedBankAccounts.Contains(lBooking.BankAccount.ID) && lBooking.OffsetBankAccount != null && SelectedBankAccounts.Contains(lBooking.OffsetBankAccount.ID)));

                        // Split bookings are taken out and re-added only if at least one entry
                        // lies in a selected category.
                        var SplitBookings = FilteredBookings.FindAll(lBooking => lBooking.IsSplitBooking && lBooking.User != null && lBooking.User.ID == ProgramInfo.CurrentUser.ID);
                        // Split bookings are taken out here and handled by the loop below, which
                        // re-adds only those with at least one entry in a selected category.
                        FilteredBookings.RemoveAll(lBooking => SplitBookings.Contains(lBooking));

                        foreach (var Booking in SplitBookings)
                        {
                            List<Finanzmanager.Model.SplitBookingEntry> Entries = new List<SplitBookingEntry>();

                            // Example: a split booking with entries in categories A and B, where
                            // only A is selected, keeps just its A entry.
                            foreach (var SplitEntry in Booking.SplitEntries)
                            {
                                if (SelectedCategories.Contains(SplitEntry.Category))
                                {
                                    Entries.Add(SplitEntry);
                                }
                            }

                            if (Entries.Count > 0)
                            {
                                // SplitEntries is replaced on the booking object with only the
                                // entries in the selected categories.
                                Booking.SplitEntries = Entries;
                                FilteredBookings.Add(Booking);
                            }
                        }

                        // Each reported year is handled in turn. For each year, every selected
                        // option adds its reports, so the merged document is grouped by year first
                        // and by option priority second.
                        foreach (int ReportYear in ReportMonths.Keys)
                        {
                            // A booking is reported only if its month is in that year's month
                            // list, so partial first and last years are cut to the chosen range.
                            var BookingsOfYear = FilteredBookings.FindAll(lBooking => lBooking.Year == ReportYear && ReportMonths[ReportYear].Contains(lBooking.Month));

                            // A year with no matching bookings adds no pages at all, not even an
                            // annual report.
                            if (BookingsOfYear.Count > 0)
                            {
                                // Options arrive sorted by their selected priority, which sets the
                                // order of the merged report.
                                foreach (var Option in SelectedOptions)
                                {
                                    switch (Option)
                                    {
                                        case "BookingOverview":
                                        {
                                            // BookingsOfYear itself is reassigned, so offset
                                            // bookings stay removed for every later option in the
                                            // same year.
                                            if (Option.Equals("BookingOverview") && !BookingsOverviewShowOffsetBookings)
                                            {
                                                BookingsOfYear = BookingsOfYear.FindAll(lBooking => !lBooking.IsOffsetBooking);
                                            }

                                            // GetBookingReportXml adds one progress tick per month
                                            // of the year's month list, matching the months
                                            // counted into ReportProgressMax.
                                            var lXDocument = GetBookingReportXml(BookingsOfYear, ReportMonths[ReportYear], ReportYear.ToString());
                                            // The booking report reads its data from this temp
                                            // file through XmlDataPath, so the file must be saved
                                            // before FillDataSource.
                                            string TempFilename = Controller.TempFile.GetTempfilename("xml", true, DateTime.Now, "Report");

                                            lXDocument.Save(TempFilename);

                                            if (lXDocument != null)
                                            {
                                                // The new report is the last one in the list, and
                                                // the parameter assignments below go to it through
                                                // Last().
                                                ReportsForPreview.Add(new ViewModel.Report.BookingReport() { XmlDataPath = TempFilename, DisplayName = GetReportTitle() });
                                                ReportsForPreview.Last().FillDataSource();

                                                // These parameter names must exist in BookingReport.
                                                // Each one shows its column only if that column's
                                                // tree item is checked.
                                                ReportsForPreview.Last().Parameters["BookingReportDateColumnIsVisible"].Value = SelectedColumns.Contains("ColumnDate");
                                                ReportsForPreview.Last().Parameters["BookingReportNoticeColumnIsVisible"].Value = SelectedColumns.Contains("ColumnNotice");
                                                ReportsForPreview.Last().Parameters["BookingReportAmountColumnIsVisible"].Value = SelectedColumns.Contains("ColumnAmount");
                                                ReportsForPreview.Last().Parameters["BookingReportPurposeColumnIsVisible"].Value = SelectedColumns.Contains("ColumnPurpose");
                                                ReportsForPreview.Last().Parameters["BookingReportCategoryColumnIsVisible"].Value = SelectedColumns.Contains("ColumnCategory");
                                                ReportsForPreview.Last().Parameters["BookingReportBankAccountColumnIsVisible"].Value = SelectedColumns.Contains("ColumnAccount");

                                                // FindBy searches below the settings root for the
                                                // "group by kind" item. A missing item or one with
                                                // no checked state yields false.
                                                var lTreeItem = TrvSettings[0].FindBy("Tag", "TreeItemBookingOverviewGroupKind");

                                                ReportsForPreview.Last().Parameters.Add(new DevExpress.XtraReports.Parameters.Parameter()
                                                {
                                                    Name = "EnableKindGrouping",
                                                    Value = lTreeItem != null && lTreeItem.IsChecked.HasValue ? lTreeItem.IsChecked.Value : false,
                                                    Visible = false
                                                });
                                            }
                                        }
                                        break;

                                        case "AnnualReport":
                                        {
                                            // GetAnnualReportXml passes BookingsOfYear to
                                            // GetHierarchicalCategoryValues, which replaces split
                                            // bookings inside that same list with their converted
                                            // bookings. Options handled after this in the same
                                            // year therefore see converted entries instead of the
                                            // split bookings.
                                            var lDocument = GetAnnualReportXml(BookingsOfYear, ReportYear.ToString(), ReportMonths[ReportYear], SelectedBankAccounts);

                                            if (lDocument != null)
                                            {
                                                ReportsForPreview.Add(new Finanzmanager.ViewModel.Report.AnnualReport() { DataSource = GetDataSet(lDocument), DisplayName = GetReportTitle() });
                                            }

                                            // Parameters go on ReportsForPreview.Last(), which is
                                            // the annual report just added when lDocument is not
                                            // null.
                                            var lTreeItem = TrvSettings[0].FindBy("Tag", "TreeItemAnnualReportBarChart");

                                            // Each flag is read from its own settings item, and a
                                            // missing item or one with no checked state gives
                                            // false. The parameters are hidden, so they do not
                                            // appear in the preview's parameter panel.
                                            ReportsForPreview.Last().Parameters.Add(new DevExpress.XtraReports.Parameters.Parameter()
                                            {
                                                Name = "EnableBarChart",
                                                Value = lTreeItem != null && lTreeItem.IsChecked.HasValue ? lTreeItem.IsChecked.Value : false,
                                                Visible = false
                                            });

                                            lTreeItem = TrvSettings[0].FindBy("Tag", "TreeItemAnnualReportCategorySummary");

                                            ReportsForPreview.Last().Parameters.Add(new DevExpress.XtraReports.Parameters.Parameter()
                                            {
                                                Name = "EnableCategorySummary",
                                                Value = lTreeItem != null && lTreeItem.IsChecked.HasValue ? lTreeItem.IsChecked.Value : false,
                                                Visible = false
                                            });

                                            lTreeItem = TrvSettings[0].FindBy("Tag", "TreeItemAnnualReportMonthlySummary");

                                            ReportsForPreview.Last().Parameters.Add(new DevExpress.XtraReports.Parameters.Parameter()
                                            {
                                                Name = "EnableMonthlySummary",
                                                Value = lTreeItem != null && lTreeItem.IsChecked.HasValue ? lTreeItem.IsChecked.Value : false,
                                                Visible = false
                                            });
                                        }
                                        break;

                                        case "CategorieChartExpenditure":
                                        {
                                            // Zero amounts go to expenditure, and revenue is
                                            // strictly above zero.
                                            var lBookings = BookingsOfYear.FindAll(lBooking => lBooking.AmountWithSign <= decimal.Zero);

                                            // Line and bar charts are independent, so both can be
                                            // produced for the same option.
                                            if (UseLineChart && lBookings.Count > 0)
                                            {
                                                // The title and subtitle are looked up with empty
                                                // fallback texts, so they are blank when the
                                                // language file has no entry.
                                                var lTitle = $"{lng.GetValue("Global", "LabelExpenditure", "")} ({lng.GetValue("Report", "TrvLineChart", "")})";
                                                var lSubTitle = lng.GetValue("Global", "LabelExpenditure", "Ausgaben");

                                                // GetLineChartReportXml replaces split bookings
                                                // inside lBookings, so a bar chart built after it in
                                                // this option receives the converted entries.
                                                XDocument lDocument = GetLineChartReportXml(lBookings, lTitle, lSubTitle, ReportYear.ToString());

                                                ReportsForPreview.Add(new Finanzmanager.ViewModel.Report.CategoryLineChartReport() { DataSource = GetDataSet(lDocument), DisplayName = GetReportTitle() });
                                            }

                                            if (UseBarChart)
                                            {
                                                // In per-month mode each month gets its own bar
                                                // chart, filtered by month from this year's
                                                // bookings.
                                                if (CategoryChartForEachMonth)
                                                {
                                                    // Every month in the year's range gets a chart, even
                                                    // one without bookings. An empty list still produces
                                                    // a document, with no chart elements and a total of
                                                    // 0.
                                                    foreach (var Month in ReportMonths[ReportYear])
                                                    {
                                                        var lTitle = $"{lng.GetValue("Global", "LabelExpenditure", "")} {Finanzmanager.Classes.Functions.Common.GetMonthName((byte)Month)} {ReportYear }" + $" ({lng.GetValue("Report", "TrvBarChart", "Balkendiagramm")})";
                                                        var lSubTitle = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + $" {Finanzmanager.Classes.Functions.Common.GetMonthName((byte)Month)} {ReportYear }";
                                                        // FindAll creates a per-month copy, so the
                                                        // split-booking expansion inside
                                                        // GetBarChartReportXml stays within that copy.
                                                        XDocument lDocument = GetBarChartReportXml(lBookings.FindAll(lBooking => lBooking.Month == Month),
                                                                                                   lTitle, lSubTitle, ReportYear.ToString(),
                                                                                                   EachSelectedCategoryOneChart, UseStackedBarChart);

                                                        if (lDocument != null)
                                                        {
                                                            ReportsForPreview.Add(GetBarChartReportModel(lDocument, GetReportTitle()));
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    var lTitle = $"{lng.GetValue("Global", "LabelExpenditure", "")} ({lng.GetValue("Report", "TrvBarChart", "Balkendiagramm")})";
                                                    var lSubTitle = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + $" {ReportYear }";
                                                    // In yearly mode the whole filtered list is passed,
                                                    // and GetBarChartReportXml expands its split
                                                    // bookings in place.
                                                    XDocument lDocument = GetBarChartReportXml(lBookings, lTitle, lSubTitle, ReportYear.ToString(), EachSelectedCategoryOneChart, UseStackedBarChart);

                                                    if (lDocument != null)
                                                    {
                                                        ReportsForPreview.Add(GetBarChartReportModel(lDocument, GetReportTitle()));
                                                    }
                                                }
                                            }
                                        }
                                        break;

                                        case "CategorieChartRevenue":
                                        {
                                            // Only amounts strictly above zero count as revenue
                                            // here. A zero amount appears only in the expenditure
                                            // charts.
                                            var lBookings = BookingsOfYear.FindAll(lBooking => lBooking.AmountWithSign > decimal.Zero);

                                            if (UseLineChart && lBookings.Count > 0)
                                            {
                                                // The line chart's title and subtitle use empty
                                                // fallbacks, like the expenditure case.
                                                var lTitle = $"{lng.GetValue("Global", "LabelRevenue", "")} ({lng.GetValue("Report", "TrvLineChart", "")})";
                                                var lSubTitle = lng.GetValue("Global", "LabelRevenue", "");
                                                XDocument lDocument = GetLineChartReportXml(lBookings, lTitle, lSubTitle, ReportYear.ToString());

                                                ReportsForPreview.Add(new Finanzmanager.ViewModel.Report.CategoryLineChartReport() { DataSource = GetDataSet(lDocument), DisplayName = GetReportTitle() });
                                            }

                                            if (UseBarChart)
                                            {
                                                if (CategoryChartForEachMonth)
                                                {
                                                    foreach (var Month in ReportMonths[ReportYear])
                                                    {
                                                        // The month name comes from GetMonthName, and the
                                                        // year is appended, so each monthly chart carries
                                                        // its own period in the title.
                                                        var lTitle = $"{lng.GetValue("Global", "LabelRevenue", "")} {Finanzmanager.Classes.Functions.Common.GetMonthName((byte)Month)} {ReportYear } " + $"({lng.GetValue("Report", "TrvBarChart", "Balkendiagramm")})";
                                                        var lSubTitle = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + $" {Finanzmanager.Classes.Functions.Common.GetMonthName((byte)Month)} {ReportYear }";
                                                        XDocument lDocument = GetBarChartReportXml(lBookings.FindAll(lBooking => lBooking.Month == Month),
                                                                                                   lTitle, lSubTitle, ReportYear.ToString(),
                                                                                                   EachSelectedCategoryOneChart, UseStackedBarChart);

                                                        if (lDocument != null)
                                                        {
                                                            ReportsForPreview.Add(GetBarChartReportModel(lDocument, GetReportTitle()));
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    var lTitle = $"{lng.GetValue("Global", "LabelRevenue", "")} ({lng.GetValue("Report", "TrvBarChart", "Balkendiagramm")})";
                                                    var lSubTitle = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + $" {ReportYear }";
                                                    // The same summarize and stacked flags as the
                                                    // expenditure charts are used, so both sides of the
                                                    // report are drawn alike.
                                                    XDocument lDocument = GetBarChartReportXml(lBookings, lTitle, lSubTitle, ReportYear.ToString(), EachSelectedCategoryOneChart, UseStackedBarChart);

                                                    if (lDocument != null)
                                                    {
                                                        ReportsForPreview.Add(GetBarChartReportModel(lDocument, GetReportTitle()));
                                                    }
                                                }
                                            }
                                        }
                                        break;
                                    }
                                }
                            }
                        }

                        // The first report becomes the container, and the pages of every later
                        // report are appended to it. Its page numbering then runs across the whole
                        // merged document.
                        if (ReportsForPreview.Count > 0)
                        {
                            // The first report in list order becomes the merged document. That is
                            // the first report of the earliest year's highest-priority option.
                            DevExpress.XtraReports.UI.XtraReport MergedReport = null;

                            foreach (var lReport in ReportsForPreview)
                            {
                                if (MergedReport == null)
                                {
                                    MergedReport = lReport;
                                    // CreateDocument builds the pages, which must happen before
                                    // other pages can be appended to them.
                                    MergedReport.CreateDocument();
                                }
                                else if (MergedReport != null)
                                {
                                    lReport.CreateDocument();
                                    // The pages of later reports are appended in list order after
                                    // each of those reports has built its own document.
                                    MergedReport.Pages.AddRange(lReport.Pages);
                                    MergedReport.PrintingSystem.ContinuousPageNumbering = true;
                                }
                            }

                            // A change to page settings forces portrait and regenerates the
                            // document from the first report only.
                            MergedReport.PrintingSystem.PageSettingsChanged += (object o, EventArgs ev) =>
                            {
                                // The handler captures MergedReport, so it stays tied to this
                                // report for as long as its printing system lives.
                                MergedReport.PrintingSystem.PageSettings.Landscape = false;
                                MergedReport.CreateDocument();
                            };

                            // Result is read in BGW_RunWorkerCompleted, which opens the preview.
                            if (MergedReport != null) { e.Result = MergedReport; }
                        }
                    }
                    else
                    {
                        App.ShowMsgBox(lng.GetValue("Report", "NoContentSet", "Inhalt des Reports wurde nicht festgelegt."), MessageBoxButton.OK, MessageBoxImage.Information);
                        e.Cancel = true;
                    }
                }
                else
                {
                    App.ShowMsgBox(lng.GetValue("Report", "NoBankAccountsSelected", "Es wurden keine Bankkonten ausgewählt."), MessageBoxButton.OK, MessageBoxImage.Information);
                    e.Cancel = true;
                }
            }
            catch (Exception ex)
            {
                // Errors are handed to the global handler and Result stays null, so no preview
                // opens.
                App.GlobalExceptionHandler(Finanzmanager.Classes.Functions.Common.CreateNewException(lng.GetValue("Report", "ErrorCreatingReport", "Beim Erstellen des Berichts trat ein Fehler auf!"), ex), true);
            }
        }

        #region Report Methods

        /// <summary>
        /// Each call loads a fresh copy from the embedded resource, so elements added for one
        /// report never appear in another.
        /// </summary>
        private XDocument GetReportXmlDataTemplate(string name)
        {
            // The resource name is the template namespace followed by the name and ".xml", for
            // example "…DataSet_Templates.Bookings.xml".
            return XDocument.Load(Application.ResourceAssembly.GetManifestResourceStream(string.Format("{1}.{0}.xml", name, "Finanzmanager.Resources.Schemata.Report_Data.DataSet_Templates")));
        }

        /// <summary>
        /// Writes the template, bookmark and captions, then one Booking element per booking, month
        /// by month. It reports one progress tick per month. Any failure is wrapped with the method
        /// name and rethrown.
        /// </summary>
        private XDocument GetBookingReportXml(List<Booking> BookingsOfYear, List<int> Months, string Year)
        {
            try
            {
                XDocument lXDocument = GetReportXmlDataTemplate("Bookings");

                // The same text serves as the bookmark in the preview's document map and as the
                // report title caption.
                string lsBookingOverviewFor = $"{lng.GetValue("Report", "BookmarkBookingOverview", "Buchungsübersicht für")} {Year }";

                lXDocument.Root.Add(new XElement("Bookmarks",
                    new XElement("ReportTitleBookmark", lsBookingOverviewFor)));

                // The captions are spliced into markup and parsed, so a translation containing &
                // or < would make XElement.Parse throw.
                lXDocument.Root.Add(XElement.Parse(
                        $@"
                        <Captions>
                          <ReportTitle>{lsBookingOverviewFor}</ReportTitle>
                          <ColPurpose>{lng.GetValue("Global", "ColumnPurpose", "Verwendungszweck")}</ColPurpose>
                          <ColAmount>{lng.GetValue("Global", "ColumnAmount", "Betrag")}</ColAmount>
                          <ColCategory>{lng.GetValue("Global", "ColumnCategory", "Kategorie")}</ColCategory>
                          <ColNotice>{lng.GetValue("Global", "ColumnNotice", "Notiz")}</ColNotice>
                          <ColDate>{lng.GetValue("Global", "ColumnDate", "Datum")}</ColDate>
                          <ColBankAccount>{lng.GetValue("Global", "ColumnAccountName", "Kontoname")}</ColBankAccount>
                        </Captions>"));

                // Bookings are written month by month in list order, and each month adds one
                // progress tick even when it is empty.
                foreach (var Month in Months)
                {
                    // Bookings of months outside the list never reach the document, but
                    // CreateReport has already limited BookingsOfYear to listed months.
                    var BookingsOfMonth = BookingsOfYear.FindAll(lBooking => lBooking.Month == Month);

                    foreach (var lBooking in BookingsOfMonth)
                    {
                        var lsColor = "#000000";

                        if (BookingsOverviewUseColors)
                        {
                            // Colours are applied only when the setting is on. Otherwise every row
                            // is black.
                            lsColor = (lBooking.Kind == Model.Booking.Revenue ? ProgramSetting.RevenueColor : ProgramSetting.ExpenditureColor).ToString();
                        }

                        // Amount is written with its sign. Each booking carries its split entries
                        // as nested SplitEntry elements, which are empty for a plain booking.
                        lXDocument.Root.Add(new XElement("Booking", new object[]
                        {
                            new XElement("ID", lBooking.ID),
                            new XElement("Purpose", lBooking.Purpose),
                            new XElement("Amount", lBooking.AmountWithSign),
                            new XElement("Category", lBooking.Category.FullName),
                            new XElement("Notice", lBooking.Notice),
                            new XElement("Kind", lBooking.Kind),
                            new XElement("KindGroupName", lBooking.Kind == Model.Booking.Revenue ? lng.GetValue("Global", "LabelRevenue", "") : lng.GetValue("Global", "LabelExpenditure", "")),
                            new XElement("Date", lBooking.Date.Date),
                            new XElement("BankAccount", lBooking.BankAccount != null ? lBooking.BankAccount.Name : ""),
                            new XElement("IsOffsetBooking", lBooking.IsOffsetBooking),
                            new XElement("ForeColor", lsColor),
                            new XElement("SplitEntries", lBooking.SplitEntries.Cast<SplitBookingEntry>().Select(splitBooking =>
                                new XElement("SplitEntry", new object[]
                                {
                                    new XElement("ID", splitBooking.ID),
                                    new XElement("Amount", splitBooking.AmountWithSign),
                                    new XElement("Purpose", splitBooking.Purpose),
                                    new XElement("Category", splitBooking.Category.FullName),
                                    new XElement("Notice", splitBooking.Notice)
                                })))
                        }));
                    }

                    BGW.ReportProgress(0);
                }

                return lXDocument;
            }
            catch (Exception ex)
            {
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Error in function [GetBookingReportXml]", ex);
            }
        }

        /// <summary>
        /// Wraps the chart data in a DataSet and returns the matching chart report class. A null
        /// display name becomes an empty string.
        /// </summary>
        private DevExpress.XtraReports.UI.XtraReport GetBarChartReportModel(XDocument DataSource, string DisplayName = null)
        {
            if (UseStackedBarChart)
            {
                // The stacked setting picks the report class, and it must agree with the stacked
                // flag used to build the XML.
                return new Finanzmanager.ViewModel.Report.CategoryStackedChartReport() { DataSource = GetDataSet(DataSource), DisplayName = DisplayName ?? "" };
            }
            else
            {
                return new Finanzmanager.ViewModel.Report.CategoryChartReport() { DataSource = GetDataSet(DataSource), DisplayName = DisplayName ?? "" };
            }
        }

        /// <summary>
        /// Builds the annual report data: two bar values and one monthly overview for each reported
        /// month, then year totals, then one element per major category and kind. It adds one
        /// progress tick at the end. Any failure is wrapped with the method name and rethrown.
        /// </summary>
        private XDocument GetAnnualReportXml(List<Booking> BookingsOfYear, string Year, List<int> Months, List<int> SelectedBankAccounts)
        {
            try
            {
                // Running year totals, accumulated month by month for the Summary element written
                // after the loop.
                decimal MonthTotalRevenue = decimal.Zero, MonthTotalExpenditure = decimal.Zero;
                XDocument lXDocument = GetReportXmlDataTemplate("AnnualReport");

                lXDocument.Root.Add(new XElement("Bookmarks",
                    new XElement("ReportTitleBookmark", $"{lng.GetValue("Report", "BookmarkAnnualReport", "Zusammenfassung für")} {Year}")));

                // Placeholders {1}, {6}, {8} and {10} all receive the year. The formatted text is
                // parsed as XML, so translated captions must not contain markup characters.
                string lsGuvWert = @"<Captions>
                                        <ReportTitle>{0} {1}</ReportTitle>
                                        <TotalRevenueLabel>{2}</TotalRevenueLabel>
                                        <TotalExpenditureLabel>{3}</TotalExpenditureLabel>
                                        <RemainingLabel>{4}</RemainingLabel>
                                        <SummaryTitleLabel>{5} {6}</SummaryTitleLabel>
                                        <TitleCategorySummary>{7} {8}</TitleCategorySummary>
                                        <TitleSubReportFinancialBalance>{9} {10}</TitleSubReportFinancialBalance>
                                        <TitleSubReportBankAccountBalance>{11}</TitleSubReportBankAccountBalance>
                                    </Captions>";

                lXDocument.Root.Add(XElement.Parse(string.Format(
                        lsGuvWert, lng.GetValue("Report", "AnnualCaptionTitle", "Einnahmen- / Ausgabenverteilung"),
                                   Year,
                                   lng.GetValue("Report", "AnnualCaptionTotalRevenue", "Gesamteinnahmen"),
                                   lng.GetValue("Report", "AnnualCaptionTotalExpenditure", "Gesamtausgaben"),
                                   lng.GetValue("Global", "AnnualCaptionRemaining", "Verbleibend"),
                                   lng.GetValue("Report", "AnnualCaptionSummaryTitle", "Jahresbilanz für"),
                                   Year,
                                   lng.GetValue("Report", "TitleCategorySummary", ""),
                                   Year,
                                   lng.GetValue("Report", "TitleSubReportFinancialBalance", ""),
                                   Year,
                                   lng.GetValue("Global", "ColumnAccountBalance", ""))));

                // Months is the list of reported months for this year from CreateReport. Months
                // outside it produce no BarElement or MonthlyOverview.
                for (byte Month = 1; Month <= 12; Month++)
                {
                    // Months outside the reported range add nothing, so a partial year has fewer
                    // BarElement and MonthlyOverview elements.
                    if (Months.Contains(Month))
                    {
                        // A copy of the loop variable is taken for the lambdas below, which filter
                        // by this month.
                        byte lMonth = Month;

                        decimal RevenueValue = decimal.Zero,
                                ExpenditureValue = decimal.Zero;

                        BookingsOfYear.FindAll(lBooking => lBooking.Month == lMonth).ForEach(lBooking =>
                        {
                            // The sign decides the bucket, with zero counted as revenue, but
                            // Amount is what gets added. Total and Remaining are computed as
                            // revenue minus expenditure.
                            if (lBooking.AmountWithSign >= decimal.Zero)
                            {
                                RevenueValue += lBooking.Amount;
                            }
                            else
                            {
                                ExpenditureValue += lBooking.Amount;
                            }
                        });

                        // Each month contributes two BarElements with the same month name, one per
                        // series. The chart groups them by SeriesName.
                        lXDocument.Root.Add(new XElement("BarElement", new object[]
                        {
                            new XElement("Month", Finanzmanager.Classes.Functions.Common.GetMonthName(lMonth)),
                            new XElement("Value", RevenueValue),
                            new XElement("SeriesName", lng.GetValue("Global", "LabelRevenue", "Einnahmen"))
                        }));

                        lXDocument.Root.Add(new XElement("BarElement", new object[]
                        {
                            new XElement("Month", Finanzmanager.Classes.Functions.Common.GetMonthName(lMonth)),
                            new XElement("Value", ExpenditureValue),
                            new XElement("SeriesName", lng.GetValue("Global", "LabelExpenditure", "Ausgaben"))
                        }));

                        // The year totals are the sums of the monthly revenue and expenditure
                        // values, so Remaining in Summary equals the sum of the monthly Totals.
                        MonthTotalRevenue += RevenueValue;
                        MonthTotalExpenditure += ExpenditureValue;

                        // Only real accounts (ID above 0) that are selected count. The "without
                        // bank account" entry (-3) never has a balance row here.
                        var lBankAccountBalances = ProgramInfo.BankAccountBalances.FindAll(lBankAccountBalance =>
                                                    lBankAccountBalance.BankAccountID > 0 && SelectedBankAccounts.Contains(lBankAccountBalance.BankAccountID) &&
                                                    lBankAccountBalance.Month == lMonth && lBankAccountBalance.Year == int.Parse(Year));

                        lBankAccountBalances?.ForEach(lBankAccountBalance =>
                        {
                            var lBankAccount = ProgramInfo.BankAccounts.Find(lBankAccount => lBankAccount.ID == lBankAccountBalance.BankAccountID);

                            if (lBankAccount != null)
                            {
                                // The account object is attached to the balance row itself. Rows
                                // come from the shared ProgramInfo list, so the assignment
                                // outlasts this report.
                                lBankAccountBalance.BankAccount = lBankAccount;
                                return;
                            }

                            // A balance whose account is not in ProgramInfo.BankAccounts still
                            // gets a row, named "[Not Found]".
                            lBankAccountBalance.BankAccount = new BankAccount() { Name = "[Not Found]" };
                        });

                        // GetUpdatedValue reads the last MonthlyOverview already in the document.
                        // This element is added to the document only at line 841, so the change is
                        // measured against the previously reported month. The first reported month
                        // finds nothing and gets 0.
                        XElement lMonthlyOverview = new XElement("MonthlyOverview",
                            new XElement("Date", new DateTime(int.Parse(Year), lMonth, 1).Date), new XElement("Total", RevenueValue - ExpenditureValue),
                            new XElement("FinancialValues",
                                new XElement("MonthlyOverviewDetailedValue",
                                    new XElement("Name", lng.GetValue("Global", "LabelRevenue", "")), new XElement("Value", RevenueValue),
                                        new XElement("AlterationValue", GetUpdatedValue(lXDocument, RevenueValue)),
                                        new XElement("AlterationPercentage", GetUpdatedValue(lXDocument, RevenueValue, false, true))),
                                new XElement("MonthlyOverviewDetailedValue",
                                    new XElement("Name", lng.GetValue("Global", "LabelExpenditure", "")), new XElement("Value", ExpenditureValue),
                                        new XElement("AlterationValue", GetUpdatedValue(lXDocument, ExpenditureValue, true)),
                                        new XElement("AlterationPercentage", GetUpdatedValue(lXDocument, ExpenditureValue, true, true)))));

                        // Bank Account Balances
                        XElement lBankAccountBalancesElement = new XElement("BankAccountBalances");

                        // The balance rows are written only when this nested settings item is
                        // checked. Otherwise the element stays empty.
                        var lTreeItem = TrvSettings[0].FindBy("Tag", "TreeItemAnnualReportMonthlySummaryBankAccountBalances");
                        if (lTreeItem != null && lTreeItem.IsChecked.HasValue && lTreeItem.IsChecked.Value)
                        {
                            // Each selected account's balance for this month is listed, together
                            // with its change and percentage change from
                            // GetAddedBankAccountBalanceValue.
                            foreach (var BankAccountBalance in lBankAccountBalances)
                                lBankAccountBalancesElement.Add(
                                        new XElement("MonthlyOverviewDetailedValue",
                                            new XElement("Name", BankAccountBalance.BankAccount.Name),
                                            new XElement("Value", BankAccountBalance.Balance),
                                            new XElement("AlterationValue", GetAddedBankAccountBalanceValue(BankAccountBalance, Month, false, Year)),
                                            new XElement("AlterationPercentage", GetAddedBankAccountBalanceValue(BankAccountBalance, Month, true, Year)))
                                    );
                        }

                        // The BankAccountBalances element is added even when empty, so each
                        // MonthlyOverview has the same shape.
                        lMonthlyOverview.Add(lBankAccountBalancesElement);

                        lXDocument.Root.Add(lMonthlyOverview);
                    }
                }

                // Example: totals of 1000 revenue and 600 expenditure give a Remaining of 400.
                lXDocument.Root.Add(new XElement("Summary",
                    new XElement("Revenue", MonthTotalRevenue),
                    new XElement("Expenditure", MonthTotalExpenditure),
                    new XElement("Remaining", MonthTotalRevenue - MonthTotalExpenditure)));

                // This call replaces split bookings in BookingsOfYear with converted bookings,
                // which changes the list the caller goes on using.
                var lSortedCategories = GetHierarchicalCategoryValues(BookingsOfYear);

                foreach (var MajorCategoryKey in lSortedCategories.Keys)
                {
                    // Value holds only bookings booked directly on the major category.
                    // WholeCategory also includes its subcategories, and each subcategory's sum
                    // appears as its own SubCategory element.
                    lXDocument.Root.Add(new XElement("MajorCategory", new object[]
                    {
                        new XElement("ID", ((Finanzmanager.Model.Category)lSortedCategories[MajorCategoryKey]["MajorCategory"]).ID),
                        new XElement("Name", ((Finanzmanager.Model.Category)lSortedCategories[MajorCategoryKey]["MajorCategory"]).Name),
                        new XElement("Value", lSortedCategories[MajorCategoryKey][(object)"Value"]),
                        new XElement("WholeCategory", lSortedCategories[MajorCategoryKey]["WholeCategory"]),
                        new XElement("KindGroupName", lSortedCategories[MajorCategoryKey]["Kind"].ToString() == Booking.Revenue ? lng.GetValue("Global", "LabelRevenue", "") : lng.GetValue("Global", "LabelExpenditure", "")),
                        new XElement("SubCategories",

                            from object subKeyValue in ((Hashtable)lSortedCategories[MajorCategoryKey]["SubCategories"]).Keys
                            select new XElement("SubCategory", new object[]
                            {
                                new XElement("ID", ((Finanzmanager.Model.Category)subKeyValue).ID),
                                new XElement("Name", ((Finanzmanager.Model.Category)subKeyValue).Name),
                                new XElement("Value", ((Hashtable)lSortedCategories[MajorCategoryKey]["SubCategories"])[subKeyValue]),
                            }))
                    }));
                }

                // There is one progress tick per annual report. This matches the "+ 1" added per
                // year to ReportProgressMax.
                BGW.ReportProgress(0);

                return lXDocument;
            }
            catch (Exception ex)
            {
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Error in function [GetAnnualReportXml]", ex);
            }
        }

        /// <summary>
        ///   Returns a dictionary with summarized bookings by category and kind. In this dictionary is possible
        ///     to find all Booking values grouped and retrieve the structure with the following keys: MajorCategory,
        ///     Subcategories, Kind.
        /// </summary>
        /// <returns> Dictionary&lt;string,Hashtable&gt; </returns>
        private Dictionary<string, Hashtable> GetHierarchicalCategoryValues(List<Booking> Bookings)
        {
            // The key is "name-kind", so one major category with both revenue and expenditure
            // bookings gives two entries. Two major categories with the same name would share one
            // entry.
            Dictionary<string, Hashtable> lSortedCategories = new Dictionary<string, Hashtable>();
            List<Booking> lSplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
            foreach (var lBooking in lSplitBookings)
            {
                // Each split booking is converted into separate bookings and added to the caller's
                // list, then removed. The caller's list changes.
                Bookings.AddRange(Classes.Functions.Converter.SplitBookingToBookings.ToBookings(lBooking));
            }
            lSplitBookings.ForEach(lBooking => Bookings.Remove(lBooking));

            // Bookings without a category are skipped. Grouping by Kind keeps revenue and
            // expenditure apart before categories are summed.
            foreach (var KindValue in Bookings.FindAll(lBooking => lBooking.Category != null).GroupBy(lBooking => lBooking.Kind))
            {
                foreach (var lBooking in KindValue)
                {
                    Category lCategory = null;

                    // Only one level is folded: a subcategory's booking goes under its direct
                    // parent.
                    if (lBooking.Category.ParentID > 0)
                    {
                        lCategory = lBooking.Category.Parent;
                    }
                    else { lCategory = lBooking.Category; }

                    var lsKey = string.Format("{0}-{1}", lCategory.Name, KindValue.Key);

                    if (!lSortedCategories.ContainsKey(lsKey))
                    {
                        // Value and WholeCategory start as boxed int 0. Convert.ToDecimal turns
                        // them into decimals on the first add.
                        lSortedCategories.Add(lsKey, new Hashtable()
                        {
                            { "MajorCategory", lCategory },
                            { "Kind", KindValue.Key },
                            { "Value", 0 },
                            { "WholeCategory", 0 },
                            { "SubCategories", new Hashtable() }
                        });
                    }

                    if (lBooking.Category.ParentID > 0)
                    {
                        var lSubcategories = (Hashtable)lSortedCategories[lsKey]["SubCategories"];
                        bool lFound = false;

                        // Subcategories are matched with Equals so that repeated bookings on the
                        // same subcategory add up.
                        foreach (Category lCat in lSubcategories.Keys)
                        {
                            if (lCat.Equals(lBooking.Category))
                            {
                                // Convert.ToDecimal accepts the stored boxed value whatever its
                                // numeric type.
                                lSubcategories[lCat] = Convert.ToDecimal(lSubcategories[lCat]) + lBooking.AmountWithSign;
                                lFound = true;
                                break;
                            }
                        }

                        if (!lFound) { lSubcategories.Add(lBooking.Category, lBooking.AmountWithSign); }
                    }
                    else
                    {
                        lSortedCategories[lsKey]["Kind"] = lBooking.Kind;
                        // Example: a major category with a direct booking of -50 and a subcategory
                        // booking of -20 gets Value -50 and WholeCategory -70.
                        lSortedCategories[lsKey]["Value"] = Convert.ToDecimal(lSortedCategories[lsKey]["Value"]) + lBooking.AmountWithSign;
                    }

                    // WholeCategory grows with every booking of the key, both direct and
                    // subcategory ones.
                    lSortedCategories[lsKey]["WholeCategory"] = Convert.ToDecimal(lSortedCategories[lsKey]["WholeCategory"]) + lBooking.AmountWithSign;
                }
            }

            return lSortedCategories;
        }

        /// <summary>
        /// Builds the category bar chart data from the given bookings. Split bookings in that list
        /// are first replaced by their converted bookings. The bookings are grouped by category and
        /// written as one ChartElement per value, followed by a caption with the currency total.
        /// </summary>
        private XDocument GetBarChartReportXml(List<Booking> Bookings, string BookmarkTitle, string ReportTitle, string Year, bool SummarizeCategories, bool UseStackedBarChart)
        {
            try
            {
                List<Finanzmanager.ViewModel.Control.ChartValue> ChartValues = new List<Control.ChartValue>();

                XDocument lXDocument = GetReportXmlDataTemplate("CategoryChart");

                lXDocument.Root.Add(new XElement("Bookmarks",
                    new XElement("ReportTitleBookmark", BookmarkTitle)));

                // Split bookings are replaced in the passed list by their converted bookings, so
                // charts sum the individual entries.
                var lSplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);

                foreach (var lBooking in lSplitBookings)
                {
                    Bookings.AddRange(Classes.Functions.Converter.SplitBookingToBookings.ToBookings(lBooking));
                }

                lSplitBookings.ForEach(lBooking => Bookings.Remove(lBooking));

                // Each group holds the bookings of one exact category, so a main category and each
                // of its subcategories form separate groups.
                foreach (var GroupValue in from lBooking in Bookings.Cast<Booking>()
                                           group lBooking by lBooking.Category into g
                                           let lValue = new { Group = g, Category = g.Key }
                                           select new { lValue.Group, lValue.Category })
                {
                    // In summarizing mode, subcategory groups add into their major category,
                    // matched by UniqueKey.
                    if (SummarizeCategories)
                    {
                        Category MajorCategory = null;

                        if (GroupValue.Category.Parent == null) { MajorCategory = GroupValue.Category; }
                        else { MajorCategory = GroupValue.Category.Parent; }

                        if (MajorCategory != null)
                        {
                            // Values are matched by the category's UniqueKey held in Tag, so each
                            // main category has at most one bar in summarizing mode.
                            var lChartValue = ChartValues.Find(lChartValue => lChartValue.Tag.ToString() == MajorCategory.UniqueKey);

                            if (lChartValue == null)
                            {
                                lChartValue = new Control.ChartValue() { Name = MajorCategory.FullName, Tag = MajorCategory.UniqueKey, Series = Year };
                                ChartValues.Add(lChartValue);
                            }

                            // Summing Amount adds every subcategory group of this main category
                            // into the same bar.
                            lChartValue.YValue += GroupValue.Group.Sum(lBooking => lBooking.Amount);
                        }
                    }
                    else if (UseStackedBarChart)
                    {
                        // For stacked charts each subcategory is a series stacked under its major
                        // category's name.
                        ChartValues.Add(new Control.ChartValue()
                        {
                            Series = UseStackedBarChart ? GroupValue.Category.Name : Year,
                            YValue = GroupValue.Group.Sum(lBooking => lBooking.Amount),
                            Name = (GroupValue.Category.Parent == null ? GroupValue.Category.Name : GroupValue.Category.Parent.Name)
                        });
                    }
                    else
                    {
                        // In the plain separate mode each exact category becomes its own bar
                        // labelled with its full name, all in the year's series.
                        ChartValues.Add(new Control.ChartValue()
                        {
                            Series = Year,
                            Name = GroupValue.Category.FullName,
                            YValue = GroupValue.Group.Sum(lBooking => lBooking.Amount)
                        });
                    }
                }

                // Without alphabetic sorting, values keep the order in which the groups first
                // appeared.
                var lChartValues = (UseAlphabeticSorting4Categories ? ChartValues.OrderBy(lChartValue => lChartValue.Name) : ChartValues.Select(lChartValue => lChartValue));

                foreach (var lChartValue in lChartValues)
                {
                    lXDocument.Root.Add(new XElement("ChartElement", new object[]
                    {
                        new XElement("Name", lChartValue.Name),
                        new XElement("Value", lChartValue.YValue),
                        new XElement("Series", lChartValue.Series)

                    }));
                }

                // The total is the sum of all chart values, so it equals the sum of the bars
                // whichever grouping mode was used.
                string lsChartTotalString = $"( {lng.GetValue("Report", "CategoryReportSubTitle", "Gesamt: ") } ";
                // The total is formatted as currency in the current culture.
                lsChartTotalString += $"{ChartValues.Sum(lChartValue => lChartValue.YValue):C2} )";

                lXDocument.Root.Add(new XElement("Captions", new XElement("ReportTitle", ReportTitle), new XElement("ReportSubTitle", lsChartTotalString)));

                return lXDocument;
            }
            catch (Exception ex)
            {
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Error in function [GetBarChartReportXml]", ex);
            }
        }

        /// <summary>
        /// Builds the category line chart data. Split bookings are expanded first, then bookings
        /// are summed into per-category points by day or by month. Missing points are filled with
        /// zeros, and one Series element is written per point. The bookings must not be empty,
        /// because Max and Min are called on them.
        /// </summary>
        private XDocument GetLineChartReportXml(List<Booking> Bookings, string BookmarkTitle, string ReportTitle, string Year)
        {
            try
            {
                // Key contains MajorCategory.
                // Value contains a List of Chart values for that Category.
                Dictionary<Category, List<Finanzmanager.ViewModel.Control.ChartValue>> ChartValues = new Dictionary<Category, List<Control.ChartValue>>();

                XDocument lXDocument = GetReportXmlDataTemplate("CategoryLineChart");

                lXDocument.Root.Add(new XElement("Bookmarks",
                    new XElement("ReportTitleBookmark", BookmarkTitle)));

                var SummarizeCategories = !DoNotSummarizeCategories;

                // Group by day if bookings of same month
                var GroupByDay = (Bookings.Max(lBooking => lBooking.Date).Month == Bookings.Min(lBooking => lBooking.Date).Month);

                List<Booking> lSplitBookings;

                lSplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);

                foreach (var lBooking in lSplitBookings)
                {
                    Bookings.AddRange(Classes.Functions.Converter.SplitBookingToBookings.ToBookings(lBooking));
                }

                lSplitBookings.ForEach(lBooking => Bookings.Remove(lBooking));

                foreach (var GroupValue in from lBooking in Bookings.Cast<Booking>()
                                           group lBooking by lBooking.Category into g
                                           let lValue = new { Group = g, Category = g.Key }
                                           select new { lValue.Group, lValue.Category })
                {
                    // Without summarizing, each exact category becomes its own line.
                    Category lCat = GroupValue.Category;

                    // When summarizing, a subcategory's points merge into its parent's list.
                    if (SummarizeCategories)
                    {
                        if (GroupValue.Category.Parent == null) { lCat = GroupValue.Category; }
                        else { lCat = GroupValue.Category.Parent; }
                    }

                    if (!ChartValues.ContainsKey(lCat))
                    {
                        ChartValues.Add(lCat, new List<Control.ChartValue>());
                    }

                    // The X keys are "dd.MM.yyyy" strings. In month mode every booking maps to the
                    // first of its month, for example 17.03.2024 becomes "01.03.2024", so a whole
                    // month sums into one point.
                    foreach (var BookingGroup in GroupValue.Group.GroupBy(lBooking => GroupByDay ? $"{lBooking.Date:dd.MM.yyyy}" : "01." + $"{lBooking.Date:MM.yyyy}"))
                    {
                        // Two subcategories summarized into one parent can produce the same key,
                        // and the second group's sum is then added to the existing point.
                        Control.ChartValue lChartValue = ChartValues[lCat].Find(lChartValue => lChartValue.XValue.Equals(BookingGroup.Key));

                        if (lChartValue == null)
                        {
                            ChartValues[lCat].Add(new Control.ChartValue() { XValue = BookingGroup.Key, YValue = BookingGroup.Sum(lBooking => lBooking.Amount) });
                        }
                        else
                        {
                            lChartValue.YValue += BookingGroup.Sum(lBooking => lBooking.Amount);
                        }
                    }
                }

                // Taken after split expansion. The range runs from the earliest to the latest
                // booking in the list.
                var lMin = Bookings.Min(lBooking => lBooking.Date);
                var lMax = Bookings.Max(lBooking => lBooking.Date);

                // The fill range is the day numbers 1 to the last booking's day in day mode, or
                // the months from the first to the last booking's month in month mode.
                dynamic lFromValue = (GroupByDay ? 1 : Convert.ToDateTime(lMin).Month);
                dynamic lToValue = (GroupByDay ? Convert.ToDateTime(lMax).Day : Convert.ToDateTime(lMax).Month);

                // Each key's list is filled in parallel. Each iteration touches only its own list
                // in ChartValues and only reads the shared dictionary.
                Parallel.ForEach(ChartValues.Keys, lKey =>
                {
                    for (int lMonth = Convert.ToInt32(lFromValue); lMonth <= Convert.ToInt32(lToValue); lMonth++)
                    {
                        // Each point's key is rebuilt as a "d.M.yyyy" string and formatted back to
                        // dd.MM.yyyy so it matches the keys made at line 1093. In day mode the
                        // month comes from the first booking in the list; in month mode the day is
                        // always 1.
                        string lXValue = $"{DateTime.Parse($"{(GroupByDay ? lMonth : 1)}.{(GroupByDay ? Bookings.First().Date.Month : lMonth)}.{Year}"):dd.MM.yyyy}";

                        if (ChartValues[lKey].Find(lChartValue => lChartValue.XValue.ToString() == lXValue) is null)
                        {
                            // A missing point goes in at index lMonth - 1, clamped to the range 0
                            // to Count - 1. For example, with points for days 1 and 3 and day 2
                            // missing, it goes in at index 1 and lands between them.
                            var lMissingEntryIndex = Convert.ToInt32(lMonth - 1 > ChartValues[lKey].Count() ? ChartValues[lKey].Count() - 1 : lMonth - 1);
                            lMissingEntryIndex = Convert.ToInt32(lMissingEntryIndex < 0 ? 0 : lMissingEntryIndex);
                            ChartValues[lKey].Insert(lMissingEntryIndex, new Control.ChartValue { XValue = lXValue, YValue = 0 });
                        }
                    }
                });

                // Sorting orders whole categories by name. The points inside each category keep
                // their list order, including the zero points inserted above.
                var lChartValues = (UseAlphabeticSorting4Categories ? ChartValues.OrderBy(lChartValue => lChartValue.Key.Name) : ChartValues.Select(lChartValue => lChartValue));

                foreach (var MajorCategoryValue in lChartValues)
                {
                    foreach (var lChartValue in MajorCategoryValue.Value)
                    {
                        lXDocument.Root.Add(new XElement("Series", new object[]
                        {
                            new XElement("Name", MajorCategoryValue.Key.Name),
                            new XElement("YValue", lChartValue.YValue),
                            new XElement("XValue", Convert.ToDateTime(lChartValue.XValue))

                        }));
                    }
                }

                var lsChartTotalString = $"( {lng.GetValue("Report", "CategoryReportSubTitle", "Gesamt: ") } ";
                // The total adds every point of every category. The inserted zero points leave it
                // unchanged.
                lsChartTotalString += $"{ChartValues.Sum(lChartValue => lChartValue.Value.Sum(lChartElement => lChartElement.YValue)):C2} )";

                lXDocument.Root.Add(new XElement("Captions", new XElement("ReportTitle", ReportTitle), new XElement("ReportSubTitle", lsChartTotalString)));

                return lXDocument;
            }
            catch (Exception ex)
            {
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Error in function [GetLineChartReportXml]", ex);
            }
        }

        /// <summary>
        /// Returns the change of one account balance against the previous month's stored balance,
        /// either as an absolute difference or, when asked, as the percentage change computed by
        /// PercentageChange.
        /// </summary>
        private double GetAddedBankAccountBalanceValue(BankAccountBalance BankAccountBalance, int Month, bool AsPercentageResult, string Year)
        {
            try
            {
                // For January the balance is compared with December of the previous year. If no
                // row is found, or anything fails, the result is 0.
                var lBankAccountBalance = ProgramInfo.BankAccountBalances.Find(lBankAccountBalance => Month != 1 ? BankAccountBalance.BankAccountID == lBankAccountBalance.BankAccountID && lBankAccountBalance.Month == Month - 1 && lBankAccountBalance.Year == Convert.ToInt32(Year) :
                                                                                                                   BankAccountBalance.BankAccountID == lBankAccountBalance.BankAccountID && lBankAccountBalance.Month == 12 && lBankAccountBalance.Year == Convert.ToInt32(Year) - 1);

                if (lBankAccountBalance == null) { return 0d; }

                if (AsPercentageResult)
                {
                    return Finanzmanager.Utilities.Math.PercentageChange((double)lBankAccountBalance.Balance, (double)BankAccountBalance.Balance, true);
                }
                else
                {
                    // Example: a March balance of 1200 against a February balance of 1000 gives
                    // 200.
                    return Convert.ToDouble(BankAccountBalance.Balance - lBankAccountBalance.Balance);
                }
            }
            catch { return 0d; }
        }

        /// <summary>
        /// Compares a month's revenue or expenditure with the same row of the last MonthlyOverview
        /// already in the document. It returns the difference or the percentage change, and 0
        /// whenever there is no earlier row or anything fails.
        /// </summary>
        private double GetUpdatedValue(XDocument xDocument, decimal CurrentValue, bool Expenditure = false, bool AsPercentageResult = false)
        {
            try
            {
                if (xDocument == null) { return 0d; }

                var APreviousValue = xDocument.Root.Descendants("MonthlyOverview");
                if (APreviousValue.Count() <= 0) { return 0d; }
                var lNode = APreviousValue.LastOrDefault();
                if (lNode == null) { return 0d; }

                if (lNode.Descendants("FinancialValues").Count() <= 0) { return 0d; }

                // The revenue or expenditure row is found by its localized name, so this must use
                // the same lng keys as the rows written at line 811.
                lNode = lNode.Element("FinancialValues").Elements().FirstOrDefault(lNode =>
                    lNode.Element("Name").Value == (Expenditure ? lng.GetValue("Global", "LabelExpenditure", "") : lng.GetValue("Global", "LabelRevenue", "")));

                if (lNode == null) { return 0d; }

                // The stored Value was written by XElement in invariant form ("1234.5"), so it is
                // parsed with en-US and not the UI culture.
                var lPreviousValue = Convert.ToDouble(lNode.Element("Value").Value, new CultureInfo("en-US"));

                if (AsPercentageResult)
                {
                    return Finanzmanager.Utilities.Math.PercentageChange(lPreviousValue, (double)CurrentValue, true);
                }
                else
                {
                    // Example: a previous revenue of 800 and a current one of 1000 give 200.
                    return (double)CurrentValue - lPreviousValue;
                }
            }
            catch { return 0d; }
        }

        #endregion Report Methods

        #region Load TreeView(Settings)

        /// <summary>
        /// Builds the whole settings tree in a local list and publishes it only when complete.
        /// Every tag set here is a key that the settings properties, GetSelectedOptions,
        /// GetSelectedColumns or CreateReport's switch look up.
        /// </summary>
        private void CreateSettingsTreeView()
        {
            try
            {
                Finanzmanager.ViewModel.Control.TreeItem lTreeItem = null;

                // The children order is fixed: [0] booking overview, [1] annual report, [2]
                // category charts. Other code indexes them by position.
                var lSettings = new List<Finanzmanager.ViewModel.Control.TreeItem> { new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvSettings", "Einstellungen"), false) { IsExpanded = true, IsChecked = false } };
                lTreeItem = lSettings[0];

                // The default priorities 1, 2 and 3 give the order booking overview, annual
                // report, category charts. Each item offers the values 1 to 3.
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvEntriesOfMonth", ""), false) { Tag = "BookingOverview", IsChecked = false, IsExpanded = true, SelectedPriority = 1, PriorityVisible = Visibility.Visible, AvailablePriorities = new List<int>() { 1, 2, 3 } });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvAnnualReport", ""), false) { Tag = "AnnualReport", IsChecked = false, IsExpanded = false, SelectedPriority = 2, PriorityVisible = Visibility.Visible, AvailablePriorities = new List<int>() { 1, 2, 3 } });
                // The empty tag keeps the chart group itself out of GetSelectedOptions. Only its
                // two chart children become options.
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvCategoryChart", ""), false) { Tag = "", IsChecked = false, IsExpanded = false, SelectedPriority = 3, PriorityVisible = Visibility.Visible, AvailablePriorities = new List<int>() { 1, 2, 3 } });

                // Only the three top-level items report priority changes, so their priorities can
                // be kept unique.
                lTreeItem.Children.ForEach(lTreeItem => lTreeItem.PropertyChanged += TreeItemPropertyChanged);

                // From here lTreeItem is the category chart group, and the chart options are added
                // below it.
                lTreeItem = lTreeItem.Children.Last();

                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvCategoriesChartExp", "Kategoriendiagramm (Ausgaben)"), false) { Tag = "CategorieChartExpenditure", IsChecked = false, IsExpanded = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvCategoriesChartRev", "Kategoriendiagramm (Einnahmen)"), false) { Tag = "CategorieChartRevenue", IsChecked = false, IsExpanded = true });
                // This child holds the chart style options rather than a report section. Its tag
                // does not match any case in CreateReport's switch.
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "CategorySettings", "Darstellung Kategoriendiagramm"), false) { IsExpanded = true, IsChecked = false, Tag = "CategorySettings", PreventChangingIsCheckedFromParent = true });

                lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvLineChart", "Liniendiagramm"), false) { IsExpanded = true, Tag = "LineChartCategories", PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvBarChart", "Balkendiagramm"), false) { IsExpanded = true, IsChecked = true, Tag = "BarChartCategories", PreventChangingIsCheckedFromParent = true });
                // The per-month and stacked options sit under the bar chart item because they
                // affect only bar charts.
                lTreeItem.Children.Last().Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "ChartForEachMonth", "Pro Monat ein Diagramm erzeugen"), false) { IsExpanded = true, Tag = "ChartForEachMonth", PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Last().Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "StackedChart", "Gestapeltes Diagramm?"), false) { IsExpanded = true, Tag = "StackedCategories", PreventChangingIsCheckedFromParent = true });

                lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "DoNotSummarizeCategories", "Haupt- und Unterkategorien getrennt"), false) { IsExpanded = true, IsChecked = false, Tag = "DoNotSummarizeCategories", PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "AlphabeticSorting", "Alphabetische Sortierung"), false) { IsExpanded = true, Tag = "AlphabeticSorting", PreventChangingIsCheckedFromParent = true });

                // The booking overview item is set up next: three display options and the column
                // group.
                lTreeItem = lSettings[0].Children[0];
                lTreeItem.IsExpanded = false;

                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvGroupBookingyByKind", "Nach Art gruppieren"), true) { Tag = "TreeItemBookingOverviewGroupKind", IsChecked = false, IsExpanded = false, PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvShowOffsetBookings", "Umbuchungen"), true) { Tag = "BookingsOverviewShowOffsetBookings", IsChecked = false, IsExpanded = false, PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvUseUserColors", "Eigene Farben verwenden"), true) { Tag = "BookingsOverviewUseColors", IsChecked = true, IsExpanded = false, PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvColOption", "Spalten für Einnahmen- / Ausgabenübersicht"), false) { Tag = "TreeItemColumnsBookingOverview", IsChecked = true, IsExpanded = false });

                // Column items use the AvailableColumns keys as tags, and these keys are what
                // GetSelectedColumns returns.
                for (int i = 0; i < AvailableColumns.Count; i++)
                {
                    // Each column item is created checked, so a new window shows every column
                    // until the user unchecks one.
                    lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(AvailableColumns.Values.ElementAt(i), false) { Tag = AvailableColumns.Keys.ElementAt(i), IsChecked = true });
                }

                // The annual report item's children give the three hidden flags set on the annual
                // report, plus the nested bank balance option.
                lTreeItem = lSettings[0].Children[1];
                lTreeItem.IsExpanded = false;

                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvAnnualReportShowBarChart", "Diagramm anzeigen"), true) { Tag = "TreeItemAnnualReportBarChart", IsChecked = true, IsExpanded = false, PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvAnnualReportShowCategorySummary", "Kategorienzusammenfassung anzeigen"), true) { Tag = "TreeItemAnnualReportCategorySummary", IsChecked = true, IsExpanded = false, PreventChangingIsCheckedFromParent = true });
                lTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvAnnualReportShowMonthlySummary", "Monatszusammenfassung anzeigen"), true) { Tag = "TreeItemAnnualReportMonthlySummary", IsChecked = true, IsExpanded = false, PreventChangingIsCheckedFromParent = true });

                // Nested under the monthly summary item. GetAnnualReportXml writes bank balances
                // only when it is checked.
                lTreeItem.Children.Last().Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Report", "TrvAnnualReportMonthlySummaryBankAccountBalances", "Kontostände ausgeben"), true) { Tag = "TreeItemAnnualReportMonthlySummaryBankAccountBalances", IsChecked = true, IsExpanded = false, PreventChangingIsCheckedFromParent = true });

                // Initialize runs on the finished root before the setter makes the tree visible.
                lSettings[0].Initialize();
                TrvSettings = lSettings;
            }
            catch (Exception ex)
            {
                // On failure the error goes to the global handler and TrvSettings keeps its
                // previous value.
                App.GlobalExceptionHandler(ex, true);
            }
        }

        #endregion Load TreeView(Settings)

        #region Load TreeView(Category)

        /// <summary>
        /// Builds the category tree from ProgramInfo.HierarchicalCategories and, with a valid
        /// licence, a second tree of tags. Every category item starts checked, and every tag item
        /// starts unchecked.
        /// </summary>
        private void CreateCategoryTreeView()
        {
            TrvCategories.Clear();

            // IsCategory is set on this root only, so GetSelectedCategories skips the root itself
            // and takes the category items below it.
            Finanzmanager.ViewModel.Control.TreeItem lRootTreeItem = new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Global", "ColumnCategory", "Kategorie"), false)
            {
                Tag = "Categories",
                IsExpanded = false,
                IsChecked = true,
                IsCategory = true
            };

            // Without a valid licence the category root starts expanded and the tag tree is not
            // built.
            if (!ProgramSetting.HasValidLicense)
            {
                lRootTreeItem.IsExpanded = true;
            }

            foreach (var MainCategory in ProgramInfo.HierarchicalCategories)
            {
                // DataContext holds the category. GetSelectedCategories matches it against
                // ProgramInfo.Categories by UniqueKey.
                var SubCategoryTreeItem = new Finanzmanager.ViewModel.Control.TreeItem(MainCategory.Name, false) { IsChecked = true, DataContext = MainCategory };

                foreach (var SubCategory in MainCategory.Children)
                {
                    // Only two levels are built: main categories and their direct children.
                    SubCategoryTreeItem.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(SubCategory.Name, false) { IsChecked = true, Parent = SubCategoryTreeItem, DataContext = SubCategory });
                }

                lRootTreeItem.Children.Add(SubCategoryTreeItem);
            }

            TrvCategories.Add(lRootTreeItem);

            if (ProgramSetting.HasValidLicense)
            {
                lRootTreeItem = new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Global", "ColumnTags", "Tags"), false)
                {
                    Tag = "Tags",
                    IsExpanded = false
                };

                // The tags are sorted by lower-cased name, so the order does not depend on letter
                // case.
                foreach (var Tag in ProgramInfo.Tags.OrderBy(tag => tag.Name.ToLower()))
                {
                    // DataContext holds the tag. FilterBookingsByHashtags casts it back and
                    // compares tag IDs with each booking's tags.
                    var lTreeItem = new Finanzmanager.ViewModel.Control.TreeItem(Tag.Name, false)
                    {
                        IsChecked = false,
                        DataContext = Tag
                    };

                    // Unchecking a tag clears its exclude marker through ChangeHashtagAction.
                    lTreeItem.CheckedChanged += new EventHandler((object o, EventArgs e) =>
                    {
                        if (!((Finanzmanager.ViewModel.Control.TreeItem)o).IsChecked.Value)
                        {
                            ChangeHashtagAction(new List<object>() { "action=unset", o });
                        }
                    });

                    lRootTreeItem.Children.Add(lTreeItem);
                    lRootTreeItem?.Initialize();
                }

                // The tag root gets its checked state from its children before it is added as
                // TrvCategories[1].
                lRootTreeItem.VerifyCheckStateAccordingToChilds();
                TrvCategories.Add(lRootTreeItem);
            }
        }

        #endregion Load TreeView(Category)

        #region Load TreeView(BankAccount)

        /// <summary>
        /// Builds the bank account tree for the current user. Active accounts go directly under the
        /// user, inactive ones into a collapsed group, and the "without bank account"
        /// pseudo-account is added last.
        /// </summary>
        private void CreateBankAccountTreeView()
        {
            TrvBankAccounts.Clear();

            // The root's tag "0" is left out by GetSelectedTreeItemsTagValue, which keeps only
            // numeric tags above 0 or negative ones when asked.
            var lBankAccountFinanzmanager = new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Global", "Account", "Konto"), false)
            {
                Tag = "0",
                IsExpanded = true,
                IsChecked = false
            };

            // The list holds only the current user, so the tree has exactly one user group.
            List<User> AllowedUsers = new List<User> { ProgramInfo.CurrentUser };

            List<BankAccount> lBankAccounts = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().BankAccount.GetAll();
            lBankAccounts = lBankAccounts.FindAll(lBankAccount => AllowedUsers.Contains(lBankAccount.User));
            // This account is never stored. Its ID of -3 is the value CreateReport checks for
            // bookings without an account.
            BankAccount NoAccountNeeded = new BankAccount() { ID = -3, Name = lng.GetValue("Global", "WithoutBankAccount", "Ohne Kontozuweisung") };

            foreach (var AllowedUser in AllowedUsers)
            {
                // The user tag "Name#ID" lets a rebuild find the previous tree and keep its
                // checked accounts.
                var lUserTag = $"{AllowedUser.Name}#{AllowedUser.ID}";
                var lBankAccountGroupPerUser = new Finanzmanager.ViewModel.Control.TreeItem(AllowedUser.Name, false) { Tag = lUserTag, IsExpanded = true, IsChecked = false, DataContext = AllowedUser };

                Finanzmanager.ViewModel.Control.TreeItem lUserTreeItem = Finanzmanager.ViewModel.Control.TreeItem.FindByProperty("Tag", lUserTag, TrvBankAccounts, false);
                // With a user node found, its checked account IDs, including -3, are collected.
                // With none found, the list is empty.
                var SelectedTreeItemTags = lUserTreeItem == null ? new List<int>() : GetSelectedTreeItemsTagValue<int>(lUserTreeItem.Children, true);

                // The Where clause already limits the accounts to this user, so the GroupBy yields
                // at most one group.
                foreach (var lBankAccountGroup in lBankAccounts.Where(lBankAccount => lBankAccount.User.Equals(AllowedUser)).GroupBy(lBankAccount => lBankAccount.User))
                {
                    // The inactive group's tag "0" keeps the group itself out of the selected
                    // account IDs.
                    var lBankAccountGroupInactive = new Finanzmanager.ViewModel.Control.TreeItem(lng.GetValue("Global", "DeactivatedBankAccounts", "inaktive"), false) { Tag = "0", IsExpanded = false, IsChecked = false };

                    foreach (var lItem in lBankAccountGroup)
                    {
                        // Active accounts are always checked. Inactive ones are checked only if
                        // they were checked before the rebuild.
                        bool IsChecked = lItem.IsActive || SelectedTreeItemTags.Contains(lItem.ID);

                        // The account ID is stored as the tag string, which
                        // GetSelectedTreeItemsTagValue<int> converts back to an int.
                        var lTreeItem = new Finanzmanager.ViewModel.Control.TreeItem(lItem.Name, false) { Tag = lItem.ID.ToString(), IsChecked = IsChecked, DataContext = lItem };

                        if (lItem.IsActive)
                        {
                            lBankAccountGroupPerUser.Children.Add(lTreeItem);
                            continue;
                        }

                        lBankAccountGroupInactive.Children.Add(lTreeItem);
                    }

                    // The inactive group appears only when the user has inactive accounts, and its
                    // checked state then follows its children.
                    if (lBankAccountGroupInactive.Children.Count > 0)
                    {
                        lBankAccountGroupPerUser.Children.Add(lBankAccountGroupInactive);
                        lBankAccountGroupInactive.VerifyCheckStateAccordingToChilds();
                    }
                }

                // The "without account" item is checked for the current user.
                lBankAccountGroupPerUser.Children.Add(new Finanzmanager.ViewModel.Control.TreeItem(NoAccountNeeded.Name, false) { Tag = NoAccountNeeded.ID.ToString(), DataContext = NoAccountNeeded, IsChecked = AllowedUser.ID == ProgramInfo.CurrentUser.ID || SelectedTreeItemTags.Contains(NoAccountNeeded.ID) });
                // Each level's checked state follows its children, bottom-up: the user group here,
                // then the root below.
                lBankAccountGroupPerUser.VerifyCheckStateAccordingToChilds();
                lBankAccountFinanzmanager.Children.Add(lBankAccountGroupPerUser);
            }

            lBankAccountFinanzmanager.VerifyCheckStateAccordingToChilds();

            lBankAccountFinanzmanager.Initialize();

            // The collection is cleared again just before the finished root is added, so it ends
            // up holding exactly one root.
            TrvBankAccounts.Clear();
            TrvBankAccounts.Add(lBankAccountFinanzmanager);
        }

        #endregion Load TreeView(BankAccount)

        /// <summary>
        /// Keeps the three top-level priorities distinct. When one changes, any other item with the
        /// same value takes the priority left free. The reassignment raises this handler again, but
        /// the new value is unique, so the second pass changes nothing.
        /// </summary>
        private void TreeItemPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e is null || string.IsNullOrEmpty(e.PropertyName)) { return; }

            if (e.PropertyName == "SelectedPriority")
            {
                // Changes that arrive before the settings tree exists, or when it has no children,
                // are ignored.
                if (TrvSettings is null || TrvSettings.Count <= 0 || TrvSettings[0].Children is null || TrvSettings[0].Children.Count <= 0) { return; }

                var lTrvRoot = TrvSettings[0];

                foreach (var lTreeItem in lTrvRoot.Children)
                {
                    // This keeps priorities 1 to 3 unique. For example, with A=1, B=2, C=3,
                    // setting C to 1 leaves 3 free, so A becomes 3.
                    if (lTreeItem.SelectedPriority == ((Finanzmanager.ViewModel.Control.TreeItem)sender).SelectedPriority && !lTreeItem.Equals(sender))
                    {
                        var lPriorities = new List<int>() { 1, 2, 3 };

                        foreach (var lInnerTreeItem in lTrvRoot.Children)
                        {
                            // Every priority currently used, including the duplicate, is removed,
                            // which leaves exactly the free value when the three items hold two
                            // distinct values.
                            lPriorities.Remove(Convert.ToInt32(lInnerTreeItem.SelectedPriority));
                        }

                        if (lPriorities.Count > 0)
                        {
                            lTreeItem.SelectedPriority = lPriorities.Last();
                        }
                    }

                    // Every top-level item is also deselected after a priority change.
                    if (lTreeItem.IsSelected) { lTreeItem.IsSelected = false; }
                }
            }
        }

        #region Selected TreeView Items

        /// <summary>
        ///   Returns the Tags of all selected and checked TreeItems from the TreeView as a List of
        ///     strings, used as Reportoptions
        /// </summary>
        private List<string> GetSelectedOptions()
        {
            try
            {
                // An empty TrvSettings makes this index throw, which ends in the warning path and
                // an empty list, so CreateReport reports that no content was chosen.
                var lRootNode = TrvSettings[0];

                if (lRootNode != null)
                {
                    Dictionary<string, int> LAvailableEntries = new Dictionary<string, int>();

                    // Only nodes with a non-empty tag that are not categories count. A duplicate
                    // tag makes Dictionary.Add throw and shows the warning.
                    foreach (var Node in Finanzmanager.ViewModel.Control.TreeItem.GetSelectedNodes(true, lRootNode))
                    {
                        // Checked setting items such as column or chart style entries are
                        // collected too. CreateReport's switch ignores the tags it does not know.
                        if (Node.Parent != null && !string.IsNullOrEmpty(Node.Tag) && !Node.IsCategory && !Node.IsRootNode)
                        {
                            LAvailableEntries.Add(Node.Tag, Node.SelectedPriority);
                        }
                    }

                    var lSortedResult = new List<string>();

                    // The result is sorted by priority, which gives the order of sections in the
                    // report.
                    foreach (var ListItem in from ListItem in LAvailableEntries
                                             orderby ListItem.Value
                                             select ListItem)
                    {
                        lSortedResult.Add(ListItem.Key);
                    }

                    return lSortedResult;
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                App.ShowMsgBox($"{lng.GetValue("Report", "GetOptionsError", "Beim Ermitteln der Auswertungsoptionen ist ein Fehler aufgetreten.")}{Environment.NewLine}{e.Message}",
                               MessageBoxButton.OK,
                               MessageBoxImage.Warning);

                App.GlobalExceptionHandler(Finanzmanager.Classes.Functions.Common.CreateNewException("Report Function[GetSelectedOptions]", e), true);

                return new List<string>();
            }
        }

        /// <summary>
        /// Returns the tags of the checked column items, which are the AvailableColumns keys.
        /// CreateReport maps each of them to one visibility parameter of the booking report.
        /// </summary>
        private List<string> GetSelectedColumns()
        {
            try
            {
                // If the settings tree is missing, the exception path shows a warning and returns
                // an empty list, which hides every column.
                var lRootNode = TrvSettings[0];

                if (lRootNode != null)
                {
                    List<string> ColumnNames = new List<string>();

                    foreach (var Node in Finanzmanager.ViewModel.Control.TreeItem.GetSelectedNodes(true, lRootNode))
                    {
                        // Only direct children of the column group count as columns.
                        if (Node.Parent != null && !Node.IsCategory && !Node.IsRootNode && Node.Parent.Tag == "TreeItemColumnsBookingOverview" && Node.Tag != null)
                        {
                            ColumnNames.Add(Node.Tag);
                        }
                    }

                    return ColumnNames;
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                App.ShowMsgBox($"{lng.GetValue("Global", "GetSelColumnsError", "Beim Ermitteln der anzuzeigenden Spalten ist ein Fehler aufgetreten.")}{Environment.NewLine}{e.Message}",
                               MessageBoxButton.OK,
                               MessageBoxImage.Warning);

                App.GlobalExceptionHandler(Finanzmanager.Classes.Functions.Common.CreateNewException("Report Function[GetSelectedColumns]", e), true);

                return new List<string>();
            }
        }

        /// <summary>
        /// Walks the given items recursively and returns the matching categories from
        /// ProgramInfo.Categories. CreateReport passes the main category items, so both main
        /// categories and subcategories are collected.
        /// </summary>
        private List<Category> GetSelectedCategories(List<Finanzmanager.ViewModel.Control.TreeItem> TreeItems)
        {
            try
            {
                List<Category> SelectedCategories = new List<Category>();

                foreach (var TreeItemChild in TreeItems)
                {
                    // A node counts if it is checked and is not a category node. The category is
                    // matched by UniqueKey against ProgramInfo.Categories, and children are
                    // searched recursively.
                    if (TreeItemChild.IsChecked == true && !TreeItemChild.IsCategory)
                    {
                        // An item without a Category in DataContext, or one whose key is not in
                        // ProgramInfo.Categories, adds nothing.
                        var lCategory = ProgramInfo.Categories.Find(lCategory => lCategory.UniqueKey == (TreeItemChild.DataContext as Category)?.UniqueKey);
                        if (lCategory != null) { SelectedCategories.Add(lCategory); }
                    }

                    if (TreeItemChild.Children.Count > 0)
                    {
                        SelectedCategories.AddRange(GetSelectedCategories(TreeItemChild.Children.ToList()));
                    }
                }

                return SelectedCategories;
            }
            catch (Exception e)
            {
                App.ShowMsgBox(lng.GetValue("Report", "GetSelectedIdsError", "Beim Ermitteln der markierten Kategorien ist ein Fehler aufgetreten."),
                               MessageBoxButton.OK,
                               MessageBoxImage.Warning);

                // The user sees a warning first, then the error is rethrown so CreateReport's
                // catch reports it and no preview opens.
                throw new Exception("Function[GetSelectedCategories]", e);
            }
        }

        /// <summary>
        /// Collects the tags of checked items, converted to T, recursing into all children. With T
        /// as int the account tree yields account IDs.
        /// </summary>
        private List<T> GetSelectedTreeItemsTagValue<T>(ObservableCollection<Finanzmanager.ViewModel.Control.TreeItem> ParentNode, bool ConsiderIDsLowerZero = false)
        {
            try
            {
                List<T> TreeItemsSelected = new List<T>();

                foreach (var Node in ParentNode)
                {
                    // Only IsChecked == true counts, so partially checked and unchecked items
                    // contribute nothing themselves.
                    if (Node.IsChecked == true)
                    {
                        if (Node.Tag is null) { continue; }

                        dynamic lNode = null;

                        try
                        {
                            // Tags that do not convert to T are skipped, for example "Name#ID" for
                            // int.
                            lNode = Convert.ChangeType(Node.Tag, typeof(T));
                        }
                        catch (Exception) { }

                        if (lNode != null)
                        {
                            var lvNode = (T)lNode;

                            if (Finanzmanager.Utilities.Common.IsNumeric(lvNode))
                            {
                                // Numeric tags must be above 0, so "0" group nodes are left out.
                                // Negative IDs such as -3 are allowed only when
                                // ConsiderIDsLowerZero is set.
                                if ((ConsiderIDsLowerZero && Convert.ToInt32(Node.Tag) < 0) || Convert.ToInt32(Node.Tag) > 0)
                                {
                                    TreeItemsSelected.Add(lvNode);
                                }
                            }
                            else
                            {
                                TreeItemsSelected.Add(lvNode);
                            }
                        }
                    }

                    // The recursion runs whatever the item's own state, so checked accounts under
                    // an unchecked or partial group are still found.
                    if (Node.Children.Count > 0)
                    {
                        TreeItemsSelected.AddRange(GetSelectedTreeItemsTagValue<T>(Node.Children, ConsiderIDsLowerZero));
                    }
                }

                return TreeItemsSelected;
            }
            catch (Exception e)
            {
                throw new Exception("Function[GetSelectedTreeItemsTagValue]", e);
            }
        }

        /// <summary>
        /// Tags marked exclude remove their bookings from the list. Other checked tags together
        /// form the set of bookings kept, without duplicates by ID. With no include tag, the list
        /// minus excluded bookings is returned.
        /// </summary>
        private List<Booking> FilterBookingsByHashtags(List<Booking> bookings)
        {
            bool hashtagFilter = false;

            try
            {
                List<Booking> DuplicatesForDistinctBooking = new List<Booking>();

                // Without a licence there is no tag tree, and the list is returned unfiltered.
                if (TrvCategories.Count > 1)
                {
                    foreach (var hashtag in TrvCategories[1].Children.ToList())
                    {
                        if (hashtag.IsChecked == true && !hashtag.IsCategory)
                        {
                            Tag tag = (Finanzmanager.Model.Tag)hashtag.DataContext;

                            // The exclude marker lives in the tree item's Tag string and is set
                            // and cleared by ChangeHashtagAction.
                            if (!string.IsNullOrEmpty(hashtag.Tag.ToString()) && Regex.IsMatch(hashtag.Tag.ToString(), ".*(action=exclude)+.*"))
                            {
                                List<Booking> BookingsToExclude = new List<Booking>();
                                BookingsToExclude.AddRange(bookings.FindAll(booking => booking.Tags.FirstOrDefault(lTag => tag.ID == lTag.ID) != null));
                                BookingsToExclude.ForEach(booking => bookings.Remove(booking));
                            }
                            else
                            {
                                DuplicatesForDistinctBooking.AddRange(bookings.FindAll(lBooking => (lBooking.Tags.FirstOrDefault(lTag => tag.ID == lTag.ID)) != null));
                                hashtagFilter = true;
                            }
                        }
                    }
                }

                if (!hashtagFilter) { return bookings; }

                // A booking carrying several included tags is collected once per tag. Grouping by
                // ID keeps the first copy only.
                return DuplicatesForDistinctBooking.GroupBy(booking => booking.ID).Select(group => group.First()).ToList();
            }
            catch (Exception e)
            {
                throw new Exception("Function[FilterBookingsByHashtags]", e);
            }
        }

        #endregion Selected TreeView Items

        /// <summary>
        /// Handles a two-item list of an action string and a tag tree item. Every action except
        /// "action=unset" checks the item. The exclude marker is always stripped, and it is
        /// appended again only when the action is "exclude", compared case-insensitively.
        /// </summary>
        private void ChangeHashtagAction(object o)
        {
            try
            {
                // The parameter is a two-item list of an action string and a tree item.
                if (o is object && (o) is IList lList && lList.Count == 2 && lList[1] is Finanzmanager.ViewModel.Control.TreeItem lNode)
                {
                    if (lList[0].ToString().ToLower() != "action=unset")
                    {
                        if (!lNode.IsChecked.Value)
                        {
                            lNode.IsChecked = true;
                        }
                    }

                    // The exclude marker is always stripped first, so it is never appended twice.
                    if (Regex.IsMatch(lNode.Tag.ToString(), ".*(action=exclude)+.*"))
                    {
                        lNode.Tag = Regex.Replace(lNode.Tag.ToString(), "action=exclude", "");
                    }

                    if (lList[0].ToString().ToLower() == "exclude")
                    {
                        // Example: a tag value "t" becomes "taction=exclude" after "exclude", and
                        // goes back to "t" after any other action.
                        lNode.Tag += "action=exclude";
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FilterBookingsByHashtags]", ex);
            }
        }
    }
}
