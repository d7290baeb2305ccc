/*
 * Builds the dashboard figures for the selected bank account, month and year held in ProgramInfo:
 * month totals, a top-five category pie and a line chart of account balances. Calculate is the
 * single recalculation path. It rebuilds the two filter trees, then the line series, the top
 * categories and the month totals, and runs on ProgramInfo and ProgramSetting changes, on
 * repository updates and on switching to the view. Hidden categories and bank accounts are kept
 * per user as comma-separated ID lists in an XML file under APPDATA, read through GetBlockedIds
 * and written through UpdateBlockedIds. The _PreventEventCheckedChanged flag keeps the tree items'
 * CheckedChanged handlers from acting while a tree is rebuilt or while a handler is already
 * updating the file.
 */
using Finanzmanager.CustomTypes;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    using Finanzmanager.Classes.Functions.Converter;
    using Finanzmanager.Model;
    using Finanzmanager.Utilities;
    using Finanzmanager.ViewModel.Control;
    using Microsoft.Practices.Unity;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Media;
    using System.Windows.Threading;
    using System.Xml.Linq;
    using Visifire.Charts;

    public class Dashboard : WorkspaceBase
    {
        //Fields
        // Decimals
        private decimal _Revenue;
        /// <summary>
        /// Backing fields of the month overview; only CalculateMonthOverview writes them, through
        /// the properties, so the view gets a change notification for each value.
        /// </summary>
        private decimal _Remaining;
        private decimal _Expenditure;
        private decimal _TotalRevenue;
        private decimal _RegularRevenue;
        private decimal _TotalExpenditure;
        private decimal _RegularExpenditure;

        // Boolean
        private bool _PreventEventCheckedChanged;

        // Enumerations
        private ETopCategoryKind _KindOfTopCategories = ETopCategoryKind.Expenditure;
        /// <summary>
        /// Picks whether the pie ranks categories by expenditure or by revenue. It also picks the
        /// XML node suffix "PieE" or "PieR", so each kind keeps its own list of hidden categories.
        /// </summary>
        public enum ETopCategoryKind : int { Revenue, Expenditure }

        // List<T>
        private List<TreeItem> _TrvCategories = new List<TreeItem>();

        // Objects
        private Chart _BankAccountLineChart;

        /// <summary>
        /// Replaced by a new list on every rebuild of the bank account tree, so bindings only see
        /// the new items because a PropertyChanged for TrvBankAccounts is raised afterwards.
        /// </summary>
        private List<TreeItem> _TrvBankAccounts = new List<TreeItem>();

        // ObservableCollections
        private ObservableCollection<LineChartSeries> BankAccountBalanceSeries { get; set; } = new ObservableCollection<LineChartSeries>();


        //Properties
        public ObservableCollection<ChartValue> TopCategories { get; set; } = new ObservableCollection<ChartValue>();

        /// <summary>
        /// DrawBankAccountChart builds a complete new Chart each time and assigns it here; the
        /// chart is swapped as a whole rather than changed in place.
        /// </summary>
        public Chart BankAccountLineChart
        {
            get { return _BankAccountLineChart; }
            set { _BankAccountLineChart = value; OnPropertyChanged(nameof(BankAccountLineChart)); }
        }
        public ETopCategoryKind KindOfTopCategories
        {
            get
            {
                return _KindOfTopCategories;
            }
            set
            {
                // Only a real change of kind does work. The tree is rebuilt before the
                // recalculation because its check marks come from the hidden list of the new kind,
                // and CalculateTopCategories reads that same list.
                if (_KindOfTopCategories != value)
                {
                    _KindOfTopCategories = value;
                    CreatePieCategoryTreeView();
                    CalculateTopCategories();
                    OnPropertyChanged(nameof(KindOfTopCategories));
                }
            }
        }


        public decimal Revenue
        {
            get { return _Revenue; }
            set { _Revenue = value; OnPropertyChanged(nameof(Revenue)); }
        }
        public decimal Expenditure
        {
            get { return _Expenditure; }
            set { _Expenditure = value; OnPropertyChanged(nameof(Expenditure)); }
        }

        public decimal RegularExpenditure
        {
            get { return _RegularExpenditure; }
            set { _RegularExpenditure = value; OnPropertyChanged(nameof(RegularExpenditure)); }
        }
        public decimal RegularRevenue
        {
            get { return _RegularRevenue; }
            set { _RegularRevenue = value; OnPropertyChanged(nameof(RegularRevenue)); }
        }

        public decimal Remaining
        {
            get { return _Remaining; }
            set { _Remaining = value; OnPropertyChanged(nameof(Remaining)); }
        }


        public decimal TotalRevenue
        {
            get { return _TotalRevenue; }
            set { _TotalRevenue = value; OnPropertyChanged(nameof(TotalRevenue)); }
        }
        public decimal TotalExpenditure
        {
            get { return _TotalExpenditure; }
            set { _TotalExpenditure = value; OnPropertyChanged(nameof(TotalExpenditure)); }
        }

        public string CurrencySigns
        {
            get { return Classes.Functions.Common.CurrencySigns; }
        }
        /// <summary>
        /// Raises no notification of its own; every path that runs Calculate raises PropertyChanged
        /// for ShowCarryOver afterwards, so a changed setting reaches the view.
        /// </summary>
        public Visibility ShowCarryOver
        {
            get { return ProgramSetting.ConsiderPreviousMonthProfit ? Visibility.Visible : Visibility.Collapsed; }
        }

        public List<TreeItem> TrvCategories
        {
            get { return _TrvCategories; }
        }
        public List<TreeItem> TrvBankAccounts
        {
            get { return _TrvBankAccounts; }
        }
        private string DashboardConfigXmlPath
        {
            // Each access rebuilds the path and, if the file does not exist yet, writes an empty
            // Settings document first, so later reads always find a file with a root element.
            get
            {
                string lPath = System.IO.Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro");
                lPath = System.IO.Path.Combine(lPath, "DashboardConfig.xml");

                if (!System.IO.File.Exists(lPath))
                {
                    XDocument lDoc = XDocument.Parse("<?xml version='1.0' encoding='utf-8'?><Settings />");
                    lDoc.Save(lPath);
                }
                return lPath;
            }
        }
        /// <summary>
        /// The category root ends with a slash because "PieE" or "PieR" is appended to it. For user
        /// ID 7 and kind Expenditure this gives "Settings/Top5Pie/uId7/PieE". The bank account root
        /// is used as it stands.
        /// </summary>
        private string XmlBlockedCategoriesRoot => $"Settings/Top5Pie/uId{ProgramInfo.CurrentUser.ID}/";
        private string XmlBlockedBankAccountsRoot => $"Settings/BankAccountLineChart/uId{ProgramInfo.CurrentUser.ID}";
        //Constructors
        public Dashboard(string name, bool preRender, Microsoft.Practices.Unity.IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            _BankAccountLineChart = new Chart() { BorderThickness = new Thickness(0) };
            BankAccountBalanceSeries = new ObservableCollection<LineChartSeries>();
            TopCategories = new ObservableCollection<ChartValue>();

            // These three subscriptions are the only outside triggers of Calculate besides
            // isSwitchToView.
            ProgramInfo.PropertyChanged += ProgammInfos_PropertyChanged;
            ProgramSetting.PropertyChanged += ProgamSettings_PropertyChanged;
            ProgramInfo.RepositoryUpdated += RepositoryUpdated;
        }

        // Event
        public void ProgammInfos_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Property names are compared without regard to case. Only changes of the balances or
            // the selected account count, and nothing is recalculated while the ContentReader
            // reports IsBusy.
            if (e.PropertyName.ToLower() == nameof(ProgramInfo.BankAccountBalances).ToLower() 
                || e.PropertyName.ToLower() == nameof(ProgramInfo.SelectedBankAccount).ToLower())
            {
                if (!IUContainer.Resolve<Controller.ContentReader>().IsBusy)
                {
                    Calculate();
                    OnPropertyChanged(nameof(ShowCarryOver));
                }
            }
        }
        private void ProgamSettings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName.ToLower() == nameof(ProgramSetting.ConsiderPreviousMonthProfit).ToLower())
            {
                Calculate();
                OnPropertyChanged(nameof(ShowCarryOver));
            }
        }
        /// <summary>
        /// Recalculates on every repository update without further checks.
        /// </summary>
        public void RepositoryUpdated(object o, EventArgs e)
        {
            Calculate();
            OnPropertyChanged(nameof(ShowCarryOver));
        }
        /// <summary>
        /// Reads the stored comma-separated string and keeps only the parts that parse as int, so
        /// "3,x,12" yields [3, 12]. A missing value gives an empty list. On an exception a message
        /// box is shown and null is returned, and every caller treats null as the signal to stop.
        /// </summary>
        private List<int> GetBlockedIds(string Root, string Element)
        {
            try
            {
                string rBlockItems = ReadValueFromXml(Root, Element, DashboardConfigXmlPath);
                if (rBlockItems == null) { return new List<int>(); }
                List<int> IDs = new List<int>();
                rBlockItems.Split(',').ForEach(lID => { if (int.TryParse(Convert.ToString(lID), out int ID)) { IDs.Add(ID); } });
                return IDs;
            }
            catch (Exception Exc)
            {
                App.ShowMsgBox(Exc, lng.GetValue("Dashboard", "GetBlockedCategoriesError", "Beim Ermitteln der deaktivierten Kategorien trat ein Fehler auf."));
                return null;
            }
        }
        /// <summary>
        /// Adds Id when it is absent and Remove is false, or removes every occurrence when it is
        /// present and Remove is true; any other combination changes nothing. Only a change
        /// rewrites the XML value. For a stored "3,5" with Id 5 and Remove true, "3" is written and
        /// true is returned. The return value tells callers whether a recalculation is needed.
        /// </summary>
        private bool UpdateBlockedIds(string Root, string Attribute, int Id, bool Remove)
        {
            bool lFileChanged = false;
            string rBlockedIDs = ReadValueFromXml(Root, Attribute, DashboardConfigXmlPath); ;
            List<int> lIDs = new List<int>();

            //convert string to list
            (rBlockedIDs ?? string.Empty).Split(',').ForEach(lId => { if (Common.IsNumeric(lId)) { lIDs.Add(Convert.ToInt32(lId)); } });

            if (!lIDs.Contains(Id) && !Remove)
            {
                lIDs.Add(Id);
                lFileChanged = true;
            }
            else if (lIDs.Contains(Id) & Remove)
            {
                while (lIDs.Contains(Id)) { lIDs.Remove(Id); }
                lFileChanged = true;
            }

            if (lFileChanged)
            {
                rBlockedIDs = string.Join(",", lIDs);
                WriteValueToXml(Root, Attribute, rBlockedIDs, DashboardConfigXmlPath);
            }
            return lFileChanged;
        }


        // Pie
        private void PieTreeItemCheckChanged(object o, EventArgs e)
        {
            try
            {
                // The flag is set before any work and is reset in finally, so CheckedChanged
                // events raised while this handler runs return at once.
                if (!(o is TreeItem) || _PreventEventCheckedChanged) { return; } _PreventEventCheckedChanged = true;
                string XmlRoot = XmlBlockedCategoriesRoot + (KindOfTopCategories == ETopCategoryKind.Expenditure ? "PieE" : "PieR");
                string rBlockedIDs = ReadValueFromXml(XmlRoot, "Categories", DashboardConfigXmlPath);
                // The Tag holds the category ID as a string, set in CreatePieCategoryTreeView; a
                // Tag that is not numeric is read as ID 0.
                int Id = Common.IsNumeric(((TreeItem)o).Tag) ? Convert.ToInt32(((TreeItem)o).Tag) : 0;

                // A null IsChecked counts as unchecked here, so such an item is added to the
                // hidden list.
                if (((TreeItem)o).IsChecked != true)
                {
                    //add to blocked
                    UpdateBlockedIds(XmlRoot, "Categories", Id, false);

                    //recalculate if necessary only
                    if (TopCategories.ToList().Find(lChartValue => lChartValue.Tag.Equals(Id)) != null) { CalculateTopCategories(); }
                }
                else
                {
                    //remove from blocked cause it's visible now
                    UpdateBlockedIds( XmlRoot, "Categories", Id, true);

                    //recalculate all
                    CalculateTopCategories();
                }
            }
            catch { return; }
            finally { _PreventEventCheckedChanged = false; }
        }
        /// <summary>
        /// Rebuilds the category filter tree: one parent per hierarchical category, sorted by name,
        /// with its direct children nested one level below. An item is checked when its ID is not
        /// in the hidden list of the current pie kind, and its Tag carries the ID as a string.
        /// </summary>
        private void CreatePieCategoryTreeView()
        {
            _PreventEventCheckedChanged = true;
            _TrvCategories = new List<TreeItem>();
            // A null list means reading the hidden IDs failed, so no tree is built.
            List<int> rBlockedCategorieIds = GetBlockedCategoryIds(); if (rBlockedCategorieIds == null) { return; }

            foreach (var lPieCategory in ProgramInfo.HierarchicalCategories.Cast<Category>().OrderBy(lCategory => lCategory.Name))
            {
                //Main-Category as parent
                TreeItem lTreeItem = new TreeItem(lPieCategory.Name, true) { IsChecked = !rBlockedCategorieIds.Contains(lPieCategory.ID), Tag = lPieCategory.ID.ToString(), IsExpanded = false };
                lTreeItem.BindEvent(this, "CheckedChanged", new Action<object, EventArgs>(PieTreeItemCheckChanged), true);

                foreach (var lChild in lPieCategory.Children)
                {
                    TreeItem lTreeItem2 = new TreeItem(lChild.Name, true) { IsChecked = !rBlockedCategorieIds.Contains(lChild.ID), Tag = lChild.ID.ToString() };
                    lTreeItem.Children.Add(lTreeItem2);
                    lTreeItem2.BindEvent(this, "CheckedChanged", new Action<object, EventArgs>(PieTreeItemCheckChanged), true);
                }
                TrvCategories.Add(lTreeItem);
            }
            OnPropertyChanged(nameof(TrvCategories));
            _PreventEventCheckedChanged = false;
        }
        /// <summary>
        /// Reads the hidden category list of the current pie kind. A failure shows a message box
        /// and returns null.
        /// </summary>
        private List<int> GetBlockedCategoryIds()
        {
            try
            {
                string XmlRoot = XmlBlockedCategoriesRoot + (KindOfTopCategories == ETopCategoryKind.Expenditure ? "PieE" : "PieR");
                return GetBlockedIds(XmlRoot, "Categories");
            }
            catch (Exception Exc)
            {
                App.ShowMsgBox(Exc, lng.GetValue("Dashboard", "GetBlockedCategoriesError", "Beim Ermitteln der deaktivierten Kategorien trat ein Fehler auf."));
                return null;
            }
        }

        // Line
        private void LineTreeItemCheckChanged(object o, EventArgs e)
        {
            try
            {
                // Same guard as in the pie handler: the flag is reset in finally and blocks
                // re-entry from events raised during the update.
                if (!(o is TreeItem) || _PreventEventCheckedChanged) { return; } _PreventEventCheckedChanged = true;
                string rBlockedIDs = ReadValueFromXml(XmlBlockedBankAccountsRoot, "BankAccounts", DashboardConfigXmlPath);
                int Id = Common.IsNumeric(((TreeItem)o).Tag) ? Convert.ToInt32(((TreeItem)o).Tag) : 0;

                if (((TreeItem)o).IsChecked != true)
                {
                    //add to blocked
                    if (UpdateBlockedIds(XmlBlockedBankAccountsRoot, "BankAccounts", Id, false)) { CalculateBankAccounts(); }
                }
                else
                {
                    //remove from blocked cause it's visible now
                    if (UpdateBlockedIds(XmlBlockedBankAccountsRoot, "BankAccounts", Id, true)) { CalculateBankAccounts(); }
                }
            }
            catch { return; }
            finally { _PreventEventCheckedChanged = false; }
        }
        /// <summary>
        /// Builds a flat, name-sorted list of every bank account in ProgramInfo.BankAccounts.
        /// Inactive accounts appear here even though CalculateBankAccounts only draws active ones.
        /// </summary>
        private void CreateLineBankAccountTreeView()
        {
            _PreventEventCheckedChanged = true;
            _TrvBankAccounts = new List<TreeItem>();
            List<int> rBlockedBankAccountIds = GetBlockedBankAccountIds(); if (rBlockedBankAccountIds == null) { return; }

            foreach (var lBankAccount in ProgramInfo.BankAccounts.Cast<BankAccount>().OrderBy(lBankAccount => lBankAccount.Name))
            {
                TreeItem lTreeItem = new TreeItem(lBankAccount.Name, true) { IsChecked = !rBlockedBankAccountIds.Contains(lBankAccount.ID), Tag = lBankAccount.ID.ToString() };
                lTreeItem.BindEvent(this, "CheckedChanged", new Action<object, EventArgs>(LineTreeItemCheckChanged), true);
                TrvBankAccounts.Add(lTreeItem);
            }
            OnPropertyChanged(nameof(TrvBankAccounts));

            _PreventEventCheckedChanged = false;
        }
        private List<int> GetBlockedBankAccountIds()
        {
            try
            {
                return GetBlockedIds(XmlBlockedBankAccountsRoot, "BankAccounts");
            }
            catch (Exception Exc)
            {
                App.ShowMsgBox(Exc, lng.GetValue("Dashboard", "GetBlockedBankAccountsError", "Beim Ermitteln der deaktivierten Bankkonten trat ein Fehler auf."));
                return null;
            }
        }
        /// <summary>
        /// If called from a thread other than the UI thread, the method queues itself on the
        /// application dispatcher and returns; the chart is only built on the UI thread.
        /// </summary>
        private void DrawBankAccountChart()
        {
            if (!App.Current.Dispatcher.CheckAccess())
            {
                App.Current.Dispatcher.BeginInvoke(new Action(() => { DrawBankAccountChart(); }));
                return;
            }

            //Create Chart
            Visifire.Charts.Chart lBankAccountLineChart = new Visifire.Charts.Chart()
            {
                IndicatorEnabled = true,
                Margin = new Thickness(0),
                BorderThickness = new Thickness(0),
                SmartLabelEnabled = false,
                ZoomingEnabled = false,
                ShadowEnabled = false,
                AnimationEnabled = ProgramSetting.AnimateCharts,
                AnimatedUpdate = true
            };

            #region Axis Y
            // The primary Y axis uses the currency sign as suffix and interlaced grid shading.
            lBankAccountLineChart.AxesY.Add(new Axis()
            {
                AxisType = AxisTypes.Primary,
                Suffix = Classes.Functions.Common.CurrencySigns,
                Title = "",
                Grids = new ChartGridCollection { new ChartGrid { InterlacedColor = new SolidColorBrush(HexCodeToColor.FromHTML("#f5f9fa")) } },
            });

            #endregion
            #region Axix X
            // The X axis shows one tick per month, labelled with the month abbreviation.
            lBankAccountLineChart.AxesX.Add(new Axis()
            {
                IntervalType = IntervalTypes.Months,
                Interval = 1,
                ValueFormatString = "MMM",
            });

            // Two or more series get the common "Konten" title, exactly one series gets its
            // account name as title, and no series gives no title.
            if (BankAccountBalanceSeries.Count > 0 && BankAccountBalanceSeries.Count > 1)
            {
                lBankAccountLineChart.Titles.Add(new Title() { Text = lng.GetValue("Dashboard", "BankAccounts", "Konten") });
            }
            else if (BankAccountBalanceSeries.Count > 0)
            {
                lBankAccountLineChart.Titles.Add(new Title() { Text = BankAccountBalanceSeries.First().Name });
            }
            #endregion

            //Series
            if (BankAccountBalanceSeries != null)
            {
                // Each LineChartSeries becomes one line whose DataSource is its list of ChartValue
                // items; a legend appears only when more than one series is drawn.
                foreach (var lLineChartSeries in BankAccountBalanceSeries)
                {
                    DataSeries lDataSeries = new DataSeries()
                    {
                        RenderAs = RenderAs.Line,
                        DataSource = lLineChartSeries.Values,
                        Name = lLineChartSeries.Name,
                        LabelEnabled = false,
                        YValueFormatString = "C2",
                        ShowInLegend = BankAccountBalanceSeries.Count > 1,
                    };
                    // The label font size is bound to the ProgramSetting.ChartValueFontSize path
                    // rather than copied, so it follows that setting.
                    lDataSeries.SetBinding(DataSeries.LabelFontSizeProperty, $"{nameof(ProgramSetting)}.{nameof(ProgramSetting.ChartValueFontSize)}");

                    // These mappings take the chart fields from ChartValue properties of the same
                    // name, except LabelText, which comes from YLabelText.
                    lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Name", Path = "Name" });
                    lDataSeries.DataMappings.Add(new DataMapping { MemberName = "XValue", Path = "XValue" });
                    lDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "YValue" });
                    lDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = "YLabelText" });
                    lDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ToolTipText" });

                    lBankAccountLineChart.Series.Add(lDataSeries);
                }
            }

            BankAccountLineChart = lBankAccountLineChart;
        }

        /// <summary>
        /// Runs the trees first, then the series and figures. The first exception stops the rest
        /// and is shown in a message box, so later parts keep their previous values.
        /// </summary>
        private void Calculate()
        {
            try
            {
                CreatePieCategoryTreeView();
                CreateLineBankAccountTreeView();
                CalculateBankAccounts();
                CalculateTopCategories();
                CalculateMonthOverview();
            }
            catch (Exception Exc) { App.ShowMsgBox(Exc); }
        }
        /// <summary>
        /// Ranks the categories of the selected month for the pie. A negative SelectedBankAccount
        /// ID takes the bookings of all accounts; otherwise only bookings of that account are
        /// taken. TopCategories is cleared first, so an early return leaves the pie empty.
        /// </summary>
        private void CalculateTopCategories()
        {
            TopCategories.Clear();
            List<Category> Categories = new List<Category>();

            List<int> rBlockedCategoryIds = GetBlockedCategoryIds(); if (rBlockedCategoryIds == null) { return; }
            if ((object)ProgramInfo.SelectedBankAccount == null) { return; }
            List<Booking> Bookings = (ProgramInfo.SelectedBankAccount.ID < 0 ? ProgramInfo.MonthBookings.ToList() : ProgramInfo.MonthBookings.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.ID == ProgramInfo.SelectedBankAccount.ID));
            List<Booking> SplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
            // Split bookings are replaced by the bookings SplitBookingToBookings makes from them,
            // so their amounts count under the parts' categories and not twice.
            foreach (var lBooking in SplitBookings) { Bookings.AddRange(SplitBookingToBookings.ToBookings(lBooking)); }
            SplitBookings.ForEach(lBooking => { Bookings.Remove(lBooking); });

            foreach (Booking lBooking in Bookings)
            {
                // Preview bookings, offset bookings unless ConsiderOffsetBookings is set, and
                // bookings with no category or a category ID of 0 or less are left out.
                if (lBooking.IsPreview) { continue; }
                if (!ProgramSetting.ConsiderOffsetBookings && lBooking.IsOffsetBooking) { continue; }
                if ((object)lBooking.Category == null || lBooking.Category.ID <= 0) { continue; }

                //Create categories for top-list
                if ((object)Categories.Find(lCategory => lCategory.ID == lBooking.Category.ID) == null) { Categories.Add(new Category(lBooking.Category)); }
                Category lExistingCategory = Categories.Find(lCategory => lCategory.ID == lBooking.Category.ID);
                // Every booking whose Kind is not Booking.Expenditure is added to the revenue.
                if (lBooking.Kind == Booking.Expenditure)
                {
                    if ((object)lExistingCategory != null)
                    {
                        lExistingCategory.Expenditure += lBooking.Amount;
                    }
                }
                else
                {
                    if ((object)lExistingCategory != null)
                    {
                        lExistingCategory.Revenue += lBooking.Amount;
                    }
                }
            }


            // Only categories with a positive sum of the chosen kind that are not hidden are kept,
            // and the five largest are taken in descending order. With expenditures A 300, B 120
            // and C 0, C is dropped and A comes before B.
            foreach (var lCategory in (KindOfTopCategories == ETopCategoryKind.Expenditure ? Categories.Where(lCategory => lCategory.Expenditure > 0 && !rBlockedCategoryIds.Contains(lCategory.ID)).OrderByDescending(lCategory => lCategory.Expenditure).Take(5) : Categories.Where(lCategory => lCategory.Revenue > 0 && !rBlockedCategoryIds.Contains(lCategory.ID)).OrderByDescending(lCategory => lCategory.Revenue).Take(5)))
            {
                // The category ID goes into Tag, where PieTreeItemCheckChanged looks it up.
                TopCategories.Add(new ChartValue() { Tag = lCategory.ID, Name = lCategory.FullName, YValue = KindOfTopCategories == ETopCategoryKind.Expenditure ? lCategory.Expenditure : lCategory.Revenue });
            }
        }
        /// <summary>
        /// Builds one line series per active, not hidden bank account and then redraws the chart.
        /// Nothing happens with no selected account or during application startup.
        /// </summary>
        private void CalculateBankAccounts()
        {
            //Create new List for storing the numbers
            List<LineChartSeries> lLineChartSeries = new List<LineChartSeries>();
            if ((object)ProgramInfo.SelectedBankAccount == null || ProgramInfo.IsApplicationOnStartup) { return; }
            List<int> rBlockedBankAccountIds = GetBlockedBankAccountIds(); if (rBlockedBankAccountIds == null) { return; }

            foreach (BankAccount lBankAccount in ProgramInfo.BankAccounts.FindAll(lBankAccount => lBankAccount.IsActive))
            {
                if (rBlockedBankAccountIds.Contains(lBankAccount.ID)) { continue; }
                LineChartSeries lBankAccounts = new LineChartSeries() { Name = lBankAccount.Name };
                // Balances of the selected year plus the December balance of the year before are
                // taken, so each line starts at the closing balance of the previous year.
                List<BankAccountBalance> lBankaccountBalances = ProgramInfo.BankAccountBalances.FindAll(lBankAccountBalance => lBankAccountBalance.BankAccountID == lBankAccount.ID && (lBankAccountBalance.Year == Convert.ToInt32(ProgramInfo.SelectedYear) || (lBankAccountBalance.Year == Convert.ToInt32(ProgramInfo.SelectedYear) - 1 && lBankAccountBalance.Month == 12)));


                // An account with no matching balances still adds an empty series, which counts
                // toward the title and legend choice in DrawBankAccountChart.
                if (lBankaccountBalances.Count > 0)
                {
                    foreach (BankAccountBalance lBankAccountBalance in lBankaccountBalances)
                    {
                        lBankAccounts.Values.Add(new ChartValue()
                        {
                            Name = lBankAccount.Name,
                            YValue = lBankAccountBalance.Balance,
                            XValue = new DateTime(lBankAccountBalance.Year, (int)lBankAccountBalance.Month, 1),
                            ToolTipText = lBankAccount.Name + ", " + Common.FormatCurrency(lBankAccountBalance.Balance, null, "{0:C}"),
                        });
                    }
                }
                lLineChartSeries.Add(lBankAccounts);
            }
            // The collection is only cleared after the new list is complete, so an early return
            // above leaves the previous series in place.
            BankAccountBalanceSeries.Clear();

            lLineChartSeries.ForEach(lValue => { BankAccountBalanceSeries.Add(lValue); });

            DrawBankAccountChart();
        }
        /// <summary>
        /// Sorts the month's bookings into four sums: regular expenditure, regular revenue, other
        /// expenditure, and everything else as revenue. Account selection and split handling match
        /// CalculateTopCategories. With no selected account or during startup the properties keep
        /// their previous values.
        /// </summary>
        private void CalculateMonthOverview()
        {
            decimal lRevenueAmount = 0;
            decimal lExpenditureAmount = 0;
            decimal lRegularExpenditureAmount = 0;
            decimal lRegularRevenueAmount = 0;
            if ((object)ProgramInfo.SelectedBankAccount == null || ProgramInfo.IsApplicationOnStartup) { return; }


            List<Booking> Bookings = (ProgramInfo.SelectedBankAccount.ID < 0 ? ProgramInfo.MonthBookings.ToList() : ProgramInfo.MonthBookings.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.ID == ProgramInfo.SelectedBankAccount.ID));
            List<Booking> SplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
            foreach (var lBooking in SplitBookings) { Bookings.AddRange(SplitBookingToBookings.ToBookings(lBooking)); }
            SplitBookings.ForEach(lBooking => { Bookings.Remove(lBooking); });
            foreach (Booking lBooking in Bookings)
            {
                if (lBooking.IsPreview) { continue; }
                // In the all-accounts view offset bookings are always left out; for a single
                // account they count only when ConsiderOffsetBookings is set.
                if (ProgramInfo.SelectedBankAccount.ID < 0 && lBooking.IsOffsetBooking) { continue; }
                if (!ProgramSetting.ConsiderOffsetBookings && lBooking.IsOffsetBooking) { continue; }
                if (lBooking.IsRegular && lBooking.Kind == Booking.Expenditure) { lRegularExpenditureAmount += lBooking.Amount; }
                else if (lBooking.IsRegular && lBooking.Kind == Booking.Revenue) { lRegularRevenueAmount += lBooking.Amount; }
                else if (lBooking.Kind == Booking.Expenditure) { lExpenditureAmount += lBooking.Amount; }
                else { lRevenueAmount += lBooking.Amount; }
            }

            Revenue = lRevenueAmount;
            Expenditure = lExpenditureAmount;
            RegularExpenditure = lRegularExpenditureAmount;
            RegularRevenue = lRegularRevenueAmount;
            TotalRevenue = lRevenueAmount + lRegularRevenueAmount;
            TotalExpenditure = lExpenditureAmount + lRegularExpenditureAmount;

            // With carry-over on, Remaining is the month balance that
            // ProgramInfo.GetMonthBankBalance reports for the selection. Otherwise it is the month
            // result alone: revenue 1000 and regular revenue 2000 against expenditure 500 and
            // regular expenditure 1200 gives 3000 - 1700 = 1300.
            if (ProgramSetting.ConsiderPreviousMonthProfit)
            {
                Remaining = ProgramInfo.GetMonthBankBalance(ProgramInfo.SelectedBankAccount, ProgramInfo.SelectedMonth, Convert.ToInt32(ProgramInfo.SelectedYear), true);
            }
            else
            {
                Remaining = (lRevenueAmount + lRegularRevenueAmount) - (lExpenditureAmount + lRegularExpenditureAmount);
            }
        }

        // Override methods
        public override void isSwitchToView()
        {
            // Every switch to this view recalculates everything, including both trees and the
            // chart.
            Calculate();
        }
    }
}
