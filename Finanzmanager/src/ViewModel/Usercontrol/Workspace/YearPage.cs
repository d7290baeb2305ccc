/*
 * Shows revenue and expenditure per month over a date range as a column chart, with totals and
 * three average trendlines. The constructor sets the range to the current calendar year and
 * subscribes to program-wide info and setting changes. Those events, the range setters, user
 * selection and ExecuteWhenViewReady all lead to CalculateBalance, which runs CalculateMonthValues
 * on a background task and publishes totals and BarChartContext; CreateBarChart then rebuilds the
 * chart on the UI thread. PreventCalculationCounter and _CalculationQueued hold calculations back
 * while the user list is updated or a pass is running, and replay one afterwards. View options are
 * persisted through ReadValueFromXml/WriteValueToXml under a single settings path.
 */
using Finanzmanager.Classes.Functions;
using MonthTotal = Finanzmanager.CustomTypes.MonthTotal;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.Control;
using Finanzmanager.ViewModel.Window;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Visifire.Charts;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public class YearPage : WorkspaceBase
    {
        #region Create/Destory Object

        /// <summary>
        ///     Initializes a new instance of the <see cref="YearPage" /> class.
        /// </summary>
        /// <param name="name">The Name of the Workspace Page.</param>
        /// <param name="preRender">Indicates whether this instance should be prerenderd or not.</param>
        public YearPage(string name, bool preRender, IUnityContainer unityContainer = null)
            : base(name, preRender, unityContainer)
        {
            // The default range is the whole current year; the fields are written directly so that
            // no property change or calculation fires during construction.
            _SDate = new DateTime(DateTime.Now.Year, 1, 1);
            _EDate = new DateTime(DateTime.Now.Year, 12, 31);
            AvailableUsers = new ObservableCollection<ListBoxEditItem>();

            // Both handlers are detached again in Dispose, after the base cleanup.
            ProgramInfo.PropertyChanged += ProgramInfos_PropertyChanged;
            ProgramSetting.PropertyChanged += ProgramSettings_PropertyChanged;
        }

        /// <summary>
        ///     Cleans up object references and unregister events.
        /// </summary>
        protected override void Dispose( bool disposing)
        {
            base.Dispose(disposing);

            ProgramInfo.PropertyChanged -= ProgramInfos_PropertyChanged;
            ProgramSetting.PropertyChanged -= ProgramSettings_PropertyChanged;
        }

        #endregion Create/Destory Object

        #region Variables

        /// <summary>
        /// Time of the last first click on a chart column; ChartItemClicked compares the current
        /// time against it to detect a second click within 300 ms.
        /// </summary>
        private DateTime _ChartItemDoubleClickTimeStamp = DateTime.Now;

        private ObservableCollection<BarChartBooking> _BarChartContext = new ObservableCollection<BarChartBooking>();
        private ObservableCollection<ListBoxEditItem> _AvailableUsers;
        private DateTime _EDate;

        private DateTime _SDate;
        private decimal _TotalRevenue;
        private decimal _AmountRemaining;
        private decimal _TotalExpenditure;
        private object _BarChart;
        /// <summary>
        /// While above zero, CalculateBalance only marks a pending request instead of running.
        /// </summary>
        private int PreventCalculationCounter { get; set; }
        /// <summary>
        /// Set when a calculation was requested while blocked; read on the UI thread after a
        /// background pass to run one more.
        /// </summary>
        private bool _CalculationQueued;
        private double _TrendlineThickness = 1;
        private string _RangeNotice = string.Empty;

        /// <summary>
        /// Month span of the last calculated range, written by CalculateMonthValues and read by
        /// ExecuteWhenViewReady to rebuild a rolling range when ShowCurrentYear is off; a missing
        /// or non-integer stored value reads as 12.
        /// </summary>
        private int LookBackMonthCount
        {
            get
            {
                if (!int.TryParse( ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "LookBack"), out int value)) return 12; return value;
            }
            set
            {
                // The getter is read for the comparison, so the stored value is only rewritten
                // when it differs.
                if (!value.Equals(LookBackMonthCount))
                    WriteValueToXml("Finanzmanager/Settings/View/YearPage", "LookBack", value.ToString());
            }
        }

        /// <summary>
        /// True when the last calculated range did not end in the current month;
        /// ExecuteWhenViewReady then starts the rolling range one month earlier. A missing or
        /// unparsable value reads as false.
        /// </summary>
        private bool IgnoreCurrentMonth
        {
            get => bool.TryParse( ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "IgnoreCurrentMonth"), out bool value) && value;
            set
            {
                if (!value.Equals(IgnoreCurrentMonth))
                    WriteValueToXml("Finanzmanager/Settings/View/YearPage", "IgnoreCurrentMonth", value.ToString());
            }
        }

        #endregion Variables

        #region External Properties

        /// <summary>
        /// The setter moves the CollectionChanged handler from the old collection to the new one,
        /// so items added later get their selection handler through AvailableUsers_Changed.
        /// </summary>
        public ObservableCollection<ListBoxEditItem> AvailableUsers
        {
            get => _AvailableUsers;
            set
            {
                if (_AvailableUsers != null) _AvailableUsers.CollectionChanged -= AvailableUsers_Changed;

                _AvailableUsers = value;

                if (_AvailableUsers != null) _AvailableUsers.CollectionChanged += AvailableUsers_Changed;

                OnPropertyChanged(nameof(AvailableUsers));
            }
        }

        /// <summary>
        /// Every assignment recalculates, even with an unchanged value; code that changes both ends
        /// writes the fields directly to avoid two calculations.
        /// </summary>
        public DateTime SDate
        {
            get => _SDate;
            set
            {
                _SDate = value;
                OnPropertyChanged(nameof(SDate));
                CalculateBalance();
            }
        }

        /// <summary>
        /// Same as SDate: each assignment notifies and requests a recalculation.
        /// </summary>
        public DateTime EDate
        {
            get => _EDate;
            set
            {
                _EDate = value;
                OnPropertyChanged(nameof(EDate));
                CalculateBalance();
            }
        }

        public bool ShowCurrentYear
        {
            // No stored value, or an unparsable one, counts as true.
            get => bool.TryParse( ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "ShowCurrentYear"), out bool value) ? value : true;
            set
            {
                WriteValueToXml("Finanzmanager/Settings/View/YearPage", "ShowCurrentYear", value.ToString());
                OnPropertyChanged(nameof(ShowCurrentYear));
                // Only the month and year are compared, because each comparison date reuses the
                // range's own day (1–31 always fits January and December). For example, 1 Jan to
                // 31 Dec of the current year causes no reset and no recalculation, while 1 Feb of
                // the current year does.
                if (value &&
                    (!EDate.Equals(new DateTime(DateTime.Now.Year, 12, EDate.Day)) ||
                    !SDate.Equals(new DateTime(DateTime.Now.Year, 1, SDate.Day))))
                {
                    // Writing the fields and notifying afterwards runs a single CalculateBalance
                    // instead of one per setter.
                    _EDate = new DateTime(DateTime.Now.Year, 12, 31);
                    _SDate = new DateTime(DateTime.Now.Year, 1, 1);
                    OnPropertyChanged(nameof(SDate));
                    OnPropertyChanged(nameof(EDate));
                    CalculateBalance();
                }
            }
        }

        /// <summary>
        /// Set from the background task in CalculateBalance, so this notification can be raised off
        /// the UI thread.
        /// </summary>
        public decimal AmountRemaining
        {
            get => _AmountRemaining;
            set
            {
                _AmountRemaining = value;
                OnPropertyChanged(nameof(AmountRemaining));
            }
        }

        public decimal TotalExpenditure
        {
            get => _TotalExpenditure;
            set
            {
                _TotalExpenditure = value;
                OnPropertyChanged(nameof(TotalExpenditure));
            }
        }

        public decimal TotalRevenue
        {
            get => _TotalRevenue;
            set
            {
                _TotalRevenue = value;
                OnPropertyChanged(nameof(TotalRevenue));
            }
        }

        /// <summary>
        /// Year suffix filled in by CalculateMonthValues, such as " 2023/2024".
        /// </summary>
        public string RangeNotice
        {
            get => _RangeNotice;
            set
            {
                _RangeNotice = value;
                OnPropertyChanged(nameof(RangeNotice));
            }
        }

        public bool RenderAsStackedColumn
        {
            // A missing or unparsable value counts as true, so the stacked view is the default.
            get => !bool.TryParse(ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "RenderAsStackedColumn"), out bool value) || value;
            set
            {

                WriteValueToXml("Finanzmanager/Settings/View/YearPage", "RenderAsStackedColumn", value.ToString());
                OnPropertyChanged(nameof(RenderAsStackedColumn));
                // A full recalculation rather than a redraw, because each BarChartBooking receives
                // the stacked flag in its constructor.
                CalculateBalance();
            }
        }

        public bool ShowChartLabels
        {
            // A missing or unparsable value counts as true.
            get => !bool.TryParse(ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "ShowChartLabels"), out bool value) || value;
            set
            {
                WriteValueToXml("Finanzmanager/Settings/View/YearPage", "ShowChartLabels", value.ToString());
                // Only a rebuild is needed, since labels are switched by a data mapping in
                // CreateBarChart and not by the booking data.
                CreateBarChart();
                OnPropertyChanged(nameof(ShowChartLabels));
            }
        }

        public ObservableCollection<BarChartBooking> BarChartContext
        {
            get => _BarChartContext;
            set
            {
                _BarChartContext = value;
                OnPropertyChanged(nameof(BarChartContext));
            }
        }

        /// <summary>
        /// Holds the chart built by CreateBarChart; the whole object is replaced on each rebuild.
        /// </summary>
        public object BarChart
        {
            get => _BarChart;
            set
            {
                _BarChart = value;
                OnPropertyChanged(nameof(BarChart));
                // ShowTrendlineInfoIcon depends on BarChart being non-null, so it is notified too.
                OnPropertyChanged(nameof(ShowTrendlineInfoIcon));
            }
        }

        public double TrendlineThickness
        {
            // A missing or unparsable value reads as 1.
            get => !double.TryParse( ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "TrendlineThickness"), out double value) ? 1 : value;
            set
            {
                if (!value.Equals(TrendlineThickness))
                {
                    WriteValueToXml("Finanzmanager/Settings/View/YearPage", "TrendlineThickness", value.ToString());
                    OnPropertyChanged(nameof(TrendlineThickness));
                }
            }
        }

        public bool ShowTrendline {
            // A missing or unparsable value reads as false.
            get => bool.TryParse( ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "ShowTrendLine"), out bool value) && value;
            set
            {
                WriteValueToXml("Finanzmanager/Settings/View/YearPage", "ShowTrendLine", value.ToString());
                OnPropertyChanged(nameof(ShowTrendline));
                OnPropertyChanged(nameof(ShowTrendlineInfoIcon));
            } 
        }

        /// <summary>
        /// True only when trendlines are switched on and a chart exists.
        /// </summary>
        public bool ShowTrendlineInfoIcon => ShowTrendline && BarChart != null;

        /// <summary>
        /// Expenditure of every month is summed, but the divisor counts only months with any
        /// revenue or expenditure, so empty months do not lower the average. Example: months with
        /// expenditure 100, 0 (and no revenue) and 200 give a total of 300 over a divisor of 2.
        /// </summary>
        public double ExpenditureTrendlineValue {
            get {
                // An empty context returns 0 before any division.
                if (BarChartContext.Count <= 0) return 0;
                decimal total = 0;
                BarChartContext.ToList().ForEach(lValue => total += lValue.Expenditure);
                return Utilities.Math.Average((double)total, BarChartContext.Where(lvalue => lvalue.Expenditure > 0 || lvalue.Revenue > 0).Count(), 2);
            } 
        }

        /// <summary>
        /// Same averaging rule as ExpenditureTrendlineValue, applied to revenue.
        /// </summary>
        public double RevenueTrendlineValue {
            get {
                if (BarChartContext.Count <= 0) return 0;
                decimal total = 0;
                BarChartContext.ToList().ForEach(lValue => total += lValue.Revenue);
                return Utilities.Math.Average((double)total, BarChartContext.Where(lvalue => lvalue.Expenditure > 0 || lvalue.Revenue > 0).Count(), 2);
            } 
        }

        /// <summary>
        /// Per-month profit is revenue minus expenditure and can be negative; the divisor again
        /// skips months without any bookings.
        /// </summary>
        public double ProfitTrendlineValue {
            get {
                if (BarChartContext.Count <= 0) return 0;
                decimal total = 0;
                BarChartContext.ToList().ForEach(lValue => total += lValue.Revenue - lValue.Expenditure);
                return Utilities.Math.Average((double)total, BarChartContext.Where(lvalue => lvalue.Expenditure > 0 || lvalue.Revenue > 0).Count(), 2);
            } 
        }
        #endregion External Properties

        #region Events

        private void ProgramInfos_PropertyChanged( object s, PropertyChangedEventArgs e)
        {
            // All changes are ignored during startup; the IsApplicationOnStartup case therefore
            // runs only once the flag has been cleared, and it performs the initial set-up.
            if (ProgramInfo.IsApplicationOnStartup) return;

            switch (e.PropertyName)
            {
                case nameof(ProgramInfo.SelectedYear):
                    // Only the calendar-year mode follows the selected year; a rolling range is
                    // left alone.
                    if (ShowCurrentYear)
                    {
                        _EDate = new DateTime(Convert.ToInt32(ProgramInfo.SelectedYear), 12, 31);
                        _SDate = new DateTime(Convert.ToInt32(ProgramInfo.SelectedYear), 1, 1);
                        OnPropertyChanged(nameof(SDate));
                        OnPropertyChanged(nameof(EDate));
                        CalculateBalance();
                    }
                    break;
                case nameof(ProgramInfo.CurrentUser):
                    // Raising the counter makes the IsSelected changes from ShowAvailableUsers and
                    // SelectUser only queue a calculation instead of starting one per item.
                    PreventCalculationCounter++;
                    ShowAvailableUsers(true);
                    SelectUser(ProgramInfo.CurrentUser);
                    PreventCalculationCounter--;
                    // Calculates immediately only for the account with ID -2, the same case in
                    // which ShowAvailableUsers enables every user; otherwise the queued flag stays
                    // set until the next calculation.
                    if (ProgramInfo.SelectedBankAccount != null && ProgramInfo.SelectedBankAccount.ID == -2) CalculateBalance();
                    break;
                case nameof(ProgramInfo.SelectedBankAccount):
                    if (ProgramInfo.SelectedBankAccount != null)
                    {
                        PreventCalculationCounter++;
                        // Without the SwitchedProgramUser flag, existing items keep their
                        // selection and only their enabled state is refreshed.
                        ShowAvailableUsers();
                        PreventCalculationCounter--;
                        CalculateBalance();
                    }
                    break;
                case nameof(ProgramInfo.IsApplicationOnStartup):
                    ExecuteWhenViewReady();
                    break;
            }
        }

        private void ProgramSettings_PropertyChanged(object s, PropertyChangedEventArgs e)
        {
            // Of the program settings, only the offset-booking option affects these totals.
            if (e.PropertyName == nameof(ProgramSetting.ConsiderOffsetBookings)) CalculateBalance();
        }

        #endregion Events

        #region Commands

        /// <summary>
        ///     Calculate balance amounts.
        /// </summary>
        private void CalculateBalance()
        {
            // A blocked request only records itself and returns.
            if (PreventCalculationCounter > 0) { _CalculationQueued = true; return; }
            // Cleared before the pass starts, so requests arriving during this pass set it again
            // and are replayed.
            _CalculationQueued = false;

            // The counter doubles as a busy flag for the background pass: every SDate/EDate setter
            // and user-selection change that arrives while it is above zero is queued, and one
            // recalculation runs when the current pass finishes. The counter is decremented only
            // on the normal path; CalculateMonthValues
            // catches its own exceptions, but a throw elsewhere in the task leaves the counter
            // raised and blocks every later calculation.
            PreventCalculationCounter++;
            //Erstellung als Task, damit das calculate Fenster noch korrekt angezeigt wird!
            Task.Factory.StartNew(() =>
            {
                // Runs on a thread-pool thread; the property setters below therefore raise
                // PropertyChanged off the UI thread.
                var monthTotal = new MonthTotal();
                ObservableCollection<BarChartBooking> barChartContext = new ObservableCollection<BarChartBooking>();

                // On failure this returns an empty dictionary, so the totals become zero and the
                // chart is empty, but the pass still completes.
                Dictionary<DateTime, MonthTotal> barChartElements = CalculateMonthValues();
                foreach (DateTime key in barChartElements.Keys)
                {
                    MonthTotal monthValue = barChartElements[key];
                    monthTotal.Expenditure += monthValue.Expenditure;
                    monthTotal.Revenue += monthValue.Revenue;
                    // Each item captures the stacked flag at creation. ShowLongMonthName is set
                    // when the range crosses a year boundary, for example Nov 2023 to Feb 2024.
                    barChartContext.Add(new BarChartBooking(RenderAsStackedColumn)
                    {
                        Year = key.Year,
                        Revenue = monthValue.Revenue,
                        Month = (byte)key.Month,
                        Use3CharMonthName = true,
                        Expenditure = monthValue.Expenditure,
                        Tag = new DateTime(key.Year,key.Month,1),
                        ShowLongMonthName = EDate.Year - SDate.Year > 0
                    });
                }

                // Totals over all months of the range; Remaining is derived inside MonthTotal.
                TotalExpenditure = monthTotal.Expenditure;
                TotalRevenue = monthTotal.Revenue;
                AmountRemaining = monthTotal.Remaining;
                // The collection is replaced rather than edited, so the current chart keeps its
                // old data source until CreateBarChart rebuilds it.
                BarChartContext = barChartContext;

                // Lowering the counter, rebuilding the chart and replaying a queued request all
                // run on the UI thread after the data has been published, so a request made during
                // the pass waits for this one.
                App.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    PreventCalculationCounter--;
                    CreateBarChart();
                    // At most one replay, however many requests were queued.
                    if (_CalculationQueued) CalculateBalance();
                }));
            });
        }

        /// <summary>
        ///     Create a BarChart
        /// </summary>
        private void CreateBarChart()
        {
            // Can be called from any thread; it re-posts itself to the dispatcher because the
            // chart objects are WPF elements tied to the UI thread.
            if (!App.Current.Dispatcher.CheckAccess())
            {
                App.Current.Dispatcher.BeginInvoke(new Action(() => { CreateBarChart(); }));
                return;
            }

            // A new chart is built on every call; the previous one is dropped when BarChart is
            // replaced.
            var myChart = new Chart();
            var revenueDataSeries = new DataSeries();
            var expenditureDataSeries = new DataSeries();

            // Set Revenue DataSeries
            revenueDataSeries.YValueFormatString = "C2";
            revenueDataSeries.RenderAs = RenderAs.Column;
            revenueDataSeries.AxisYType = AxisTypes.Primary;
            revenueDataSeries.LegendText = lng.GetValue("Global", "LabelRevenue", "Revenue");
            revenueDataSeries.Color = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString("#51A936"));
            revenueDataSeries.RadiusX = new CornerRadius(3);
            revenueDataSeries.RadiusY = new CornerRadius(3);
            revenueDataSeries.Bevel = false;
            // Both series bind to the BarChartContext instance present now; a later replacement of
            // the collection needs a rebuild to show up.
            revenueDataSeries.DataSource = BarChartContext;
            // Tag carries the first-of-month date that ChartItemClicked reads when opening the
            // bookings workspace.
            revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "Tag", Path = "Tag" });
            revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "Name", Path = "MonthName" });
            revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "Revenue" });
            revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "AxisXLabel", Path = "MonthName" });
            revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "RevenueLabelText" });
            // In stacked mode both series show the remaining-amount text as their label instead of
            // their own value.
            revenueDataSeries.DataMappings.Add( new DataMapping { MemberName = "LabelText", Path = RenderAsStackedColumn ? "RemainingLabelText" : "RevenueLabelText" });
            if (ShowChartLabels)
                revenueDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelEnabled", Path = "ShowRevenueLabel" });
            // The font size follows the chart font setting through a binding resolved against the
            // series' DataContext.
            revenueDataSeries.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");
            revenueDataSeries.MouseLeftButtonUp += ChartItemClicked;

            // Set Expenditure DataSeries
            expenditureDataSeries.YValueFormatString = "C2";
            // Revenue is always a plain column; only expenditure switches to a stacked column when
            // RenderAsStackedColumn is on.
            expenditureDataSeries.RenderAs = RenderAsStackedColumn ? RenderAs.StackedColumn : RenderAs.Column;
            expenditureDataSeries.AxisYType = AxisTypes.Primary;
            expenditureDataSeries.LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben");
            expenditureDataSeries.ToolTipText = "#AxisXLabel, #YValue" + Finanzmanager.Classes.Functions.Common.CurrencySigns.Trim();
            expenditureDataSeries.Color = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString("#ba3a36"));
            expenditureDataSeries.RadiusX = new CornerRadius(3);
            expenditureDataSeries.RadiusY = new CornerRadius(3);
            expenditureDataSeries.Bevel = false;
            expenditureDataSeries.DataSource = BarChartContext;
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "Tag", Path = "Tag" });
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "Name", Path = "MonthName" });
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "Expenditure" });
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "AxisXLabel", Path = "MonthName" });
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ExpenditureLabelText" });
            expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = RenderAsStackedColumn ? "RemainingLabelText" : "ExpenditureLabelText" });
            if (ShowChartLabels)
                expenditureDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelEnabled", Path = "ShowExpenditureLabel" });
            expenditureDataSeries.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");
            expenditureDataSeries.MouseLeftButtonUp += ChartItemClicked;

            // Set Chart Properties
            myChart.Titles.Add(new Title { Text = "" });
            myChart.ShadowEnabled = false;
            myChart.SmartLabelEnabled = true;
            myChart.CornerRadius = new CornerRadius(0);
            myChart.Margin = new Thickness(5);
            myChart.BorderThickness = new Thickness(1);
            myChart.BorderBrush = new System.Windows.Media.SolidColorBrush(Finanzmanager.Classes.Functions.Converter.HexCodeToColor.FromHTML("#C8C8C8"));
            myChart.View3D = false;
            myChart.Theme = "Theme1";
            // Animation follows the program setting, which is read only when the chart is built.
            myChart.AnimationEnabled = ProgramSetting.AnimateCharts;
            myChart.AnimatedUpdate = true;
            myChart.ToolTips.Add(new ToolTip { Style = (System.Windows.Style)this.VisifireResources["ToolTipStyle"] });
            myChart.AxesY.Add(new Axis
            {
                AxisType = AxisTypes.Primary,
                Title = "",
                Grids = new ChartGridCollection { new ChartGrid { InterlacedColor = new System.Windows.Media.SolidColorBrush(Finanzmanager.Classes.Functions.Converter.HexCodeToColor.FromHTML("#f5f9fa")) } }
            });
            myChart.Series.Add(revenueDataSeries);
            myChart.Series.Add(expenditureDataSeries);

            // Set Trendline
            myChart.TrendLines.Add(new TrendLine { Value = ExpenditureTrendlineValue, LineColor = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString("#ba3a36")), ToolTipText = lng.GetValue("YearPage", "LabelTrendline", "") + " " +Finanzmanager.Utilities.Common.FormatCurrency(ExpenditureTrendlineValue)});
            myChart.TrendLines.Add(new TrendLine { Value = RevenueTrendlineValue, LineColor = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString("#51A936")), ToolTipText = lng.GetValue("YearPage", "LabelTrendline", "") + " " + Finanzmanager.Utilities.Common.FormatCurrency(RevenueTrendlineValue) });
            myChart.TrendLines.Add(new TrendLine { Value = ProfitTrendlineValue, LineColor = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString("#F79646")), ToolTipText = lng.GetValue("YearPage", "LabelTrendline", "") + " " + Finanzmanager.Utilities.Common.FormatCurrency(ProfitTrendlineValue) });
            // Bindings to this object let ShowTrendline and TrendlineThickness update the existing
            // lines without a rebuild.
            Binding bindingShowLine = new Binding("ShowTrendline") { Source = this };
            Binding bindingLineThickness = new Binding("TrendlineThickness") { Source = this };
            myChart.TrendLines[0].SetBinding(TrendLine.EnabledProperty, bindingShowLine);
            myChart.TrendLines[1].SetBinding(TrendLine.EnabledProperty, bindingShowLine);
            myChart.TrendLines[2].SetBinding(TrendLine.EnabledProperty, bindingShowLine);
            myChart.TrendLines[0].SetBinding( TrendLine.LineThicknessProperty, bindingLineThickness);
            myChart.TrendLines[1].SetBinding( TrendLine.LineThicknessProperty, bindingLineThickness);
            myChart.TrendLines[2].SetBinding( TrendLine.LineThicknessProperty, bindingLineThickness);

            // Setting BarChart also refreshes ShowTrendlineInfoIcon.
            BarChart = myChart;

            // The trendline values are computed properties with no fields, so bindings that
            // display them are refreshed explicitly after each rebuild.
            OnPropertyChanged(nameof(ProfitTrendlineValue));
            OnPropertyChanged(nameof(RevenueTrendlineValue));
            OnPropertyChanged(nameof(ExpenditureTrendlineValue));
        }

        /// <summary>
        ///     Reads the monthes to calculate.
        /// </summary>
        private Dictionary<DateTime, MonthTotal> CalculateMonthValues()
        {
            try
            {
                // Keyed by the first day of each month in the range.
                Dictionary<DateTime, MonthTotal> monthCalculations = new Dictionary<DateTime, MonthTotal>();
                List<User> Users = new List<User>();
                if (AvailableUsers != null)
                    AvailableUsers.ForEach(lItem =>
                    {
                        // Other users who set HideMyData are skipped even when selected; the
                        // current user's own item is kept whenever it is selected.
                        if (lItem.Tag.ID != ProgramInfo.CurrentUser.ID && lItem.Tag.HideMyData)
                        {
                            return;
                        }
                        if (lItem.IsSelected)
                            Users.Add(lItem.Tag);
                    });

                // Examples: 2024 to 2024 gives " 2024", 2023 to 2024 gives " 2023/2024", and 2021
                // to 2024 gives " 2021 - 2024".
                if (EDate.Year - SDate.Year == 0) RangeNotice = " " + SDate.Year;
                else if (EDate.Year - SDate.Year == 1) RangeNotice = " " + SDate.Year + "/" + EDate.Year;
                else RangeNotice = " " + SDate.Year + " - " + EDate.Year;

                // Persists the span so the next ExecuteWhenViewReady can rebuild a rolling range
                // of the same length.
                LookBackMonthCount = Finanzmanager.Utilities.Common.GetTotalMonths(SDate, EDate);
                // Example: a range ending in March while the current month is May stores true.
                IgnoreCurrentMonth = !new DateTime(EDate.Year, EDate.Month, 1).Equals(new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1));

                // Bookings of each calendar year in the range are loaded once and handed to every
                // GetMonthContent call.
                List<Booking> bookingsPerYear = new List<Booking>();
                for (int year = SDate.Year; year <= EDate.Year; year++)
                {
                    bookingsPerYear.AddRange( IUContainer.Resolve<Main>().Booking.GetYearContent(year.ToString(), Users));
                }
                
                // month and year2 step forward from SDate's month, one per loop pass.
                int month = SDate.Month;
                int year2 = SDate.Year;

                // i runs from 0 to GetTotalMonths inclusive, giving one pass per month starting at
                // SDate's month.
                for (int i = 0; i <= Utilities.Common.GetTotalMonths(SDate, EDate); i++)
                {
                    DateTime dt = new DateTime(year2, month, 1);
                    if (!monthCalculations.ContainsKey(dt))
                        monthCalculations.Add(dt, new MonthTotal());
                    var bc = IUContainer.Resolve<Main>().Booking.GetMonthContent(year2.ToString(), (byte)month, Users, bookingsPerYear);

                    // A positive account ID keeps only bookings of that account; a null account or
                    // a non-positive ID keeps bookings of all accounts.
                    if (ProgramInfo.SelectedBankAccount != null && ProgramInfo.SelectedBankAccount.ID > 0) bc = bc.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.ID == ProgramInfo.SelectedBankAccount.ID);
                    MonthTotal total = new MonthTotal();
                    foreach (Booking b in bc)
                    {
                        // Offset bookings count only when the setting allows them.
                        if (!ProgramSetting.ConsiderOffsetBookings && b.IsOffsetBooking) continue;

                        if (b.RefersToDisabledBankAccount) continue;

                        // Bookings whose Kind is neither revenue nor expenditure contribute
                        // nothing.
                        if (b.Kind == Booking.Revenue)
                        {
                            // Regular amounts are a subset of the totals and are also added to
                            // Revenue or Expenditure.
                            if (b.RegularBookingID > 0) total.RegularRevenue += b.Amount;
                            total.Revenue += b.Amount;
                        }
                        else if (b.Kind == Booking.Expenditure)
                        {
                            if (b.RegularBookingID > 0) total.RegularExpenditure += b.Amount;
                            total.Expenditure += b.Amount;
                        }
                    }
                    // Values are added to the entry created above rather than assigned; each key
                    // is visited once per call.
                    monthCalculations[dt].Expenditure += total.Expenditure;
                    monthCalculations[dt].Revenue += total.Revenue;
                    monthCalculations[dt].RegularRevenue += total.RegularRevenue;
                    monthCalculations[dt].RegularExpenditure += total.RegularExpenditure;

                    // December rolls over to January of the next year.
                    if (month == 12)
                    {
                        month = 1;
                        year2++;
                    } else month++;
                }
                return monthCalculations;
            }
            catch (Exception ex)
            {
                // The user is warned and the exception passed on, then an empty result lets
                // CalculateBalance still finish and lower the counter.
                App.ShowMsgBox(lng.GetValue("YearPage", "ErrorReadingMonthValues", "Fehler beim Lesen der Monatswerte für das gesamte Jahr."), MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return new Dictionary<DateTime, MonthTotal>();
            }
        }

        /// <summary>
        ///     Events fired when chart item clicked.
        /// </summary>
        private void ChartItemClicked(object sender, MouseButtonEventArgs e)
        {
            try
            {
                //Doppelklicksimulation
                double timeLapsed = DateTime.Now.Subtract(_ChartItemDoubleClickTimeStamp).TotalMilliseconds;
                // A click more than 300 ms after the stored stamp counts as a first click and
                // restarts timing; a click within 300 ms is treated as a double click and does not
                // update the stamp.
                if (timeLapsed > 300)
                    _ChartItemDoubleClickTimeStamp = DateTime.Now; //Erstes Einfachklick
                else if (e.Source != null && e.Source is FrameworkElement && ((FrameworkElement)e.Source).Tag != null && ((FrameworkElement)e.Source).Tag is ElementData)
                {
                    // The chart's element data points to the clicked column, whose Tag holds the
                    // month date mapped from BarChartBooking.Tag.
                    ElementData eD = (ElementData)((FrameworkElement)e.Source).Tag;
                    // When that Tag is a date, the main window switches to the bookings workspace
                    // and passes the date as SelectDate.
                    if (eD.Element != null && eD.Element is FrameworkElement && Utilities.Common.IsDate(((FrameworkElement)eD.Element).Tag))
                    {
                        ((MainWindow)App.Current.MainWindow.DataContext).SwitchWorkspace(ProgramSetting.EWorkspace.Bookings, new Dictionary<string, object>() { { "SelectDate", ((FrameworkElement)eD.Element).Tag } });
                    }
                }

            }
            catch (Exception) { }
        }

        /// <summary>
        ///     Get the available user for this bank account
        /// </summary>
        private void ShowAvailableUsers(bool SwitchedProgramUser = false)
        {
            // Raised so that per-item IsEnabled and IsSelected changes only queue one calculation.
            PreventCalculationCounter++;
            ProgramInfo.ProgramUser.ForEach(lUser =>
            {
                // All users selectable when no bank account selected, otherwise only the current user
                bool SelectUser = false;
                // With no account or the account with ID -2, every user is enabled; otherwise only
                // the current user.
                if (ProgramInfo.SelectedBankAccount == null || ProgramInfo.SelectedBankAccount.ID == -2) SelectUser = true;
                else SelectUser = lUser.Equals(ProgramInfo.CurrentUser);

                ListBoxEditItem IgnoreItem = null;
                // An existing item is matched with User.Equals.
                foreach (ListBoxEditItem lItem in AvailableUsers)
                {
                    if (lItem.Tag.Equals(lUser))
                    {
                        IgnoreItem = lItem;
                        break;
                    }
                }


                // An existing item is updated in place, and its selection is reset only when the
                // program user switched, leaving just the current user selected; otherwise a new
                // item is added, which AvailableUsers_Changed subscribes to.
                if (IgnoreItem != null)
                {
                    IgnoreItem.Tag = lUser;
                    IgnoreItem.Name = lUser.Name;
                    IgnoreItem.IsEnabled = SelectUser;
                    if (SwitchedProgramUser)
                        IgnoreItem.IsSelected = lUser.Equals(ProgramInfo.CurrentUser);
                }
                else AvailableUsers.Add(new ListBoxEditItem() { Tag = lUser, Name = lUser.Name, IsEnabled = SelectUser });
            });
            PreventCalculationCounter--;

        }

        /// <summary>
        /// Matches by ID and does nothing when no item is found; setting IsSelected reaches
        /// AvailableUser_SelectedChanged and so requests a calculation.
        /// </summary>
        private void SelectUser(User User)
        {
            ListBoxEditItem ContextItem = AvailableUsers.ToList().Find(lItem => lItem.Tag.ID == User.ID);
            if (ContextItem != null) AvailableUsers[AvailableUsers.IndexOf(ContextItem)].IsSelected = true;
        }

        /// <summary>
        /// Subscribe available users property changed event.
        /// </summary>
        private void AvailableUsers_Changed( object o, NotifyCollectionChangedEventArgs e)
        {
            // Added items get the selection handler and removed items lose it, which keeps the
            // handler count matching the collection.
            if (e.Action == NotifyCollectionChangedAction.Add)
                foreach (Object item in e.NewItems) if (item is ListBoxEditItem) ((ListBoxEditItem)item).PropertyChanged += AvailableUser_SelectedChanged;

            if (e.Action == NotifyCollectionChangedAction.Remove)
                foreach (Object item in e.OldItems) if (item is ListBoxEditItem) ((ListBoxEditItem)item).PropertyChanged -= AvailableUser_SelectedChanged;
        }

        /// <summary>
        /// User selection changed.
        /// </summary>
        private void AvailableUser_SelectedChanged(object o, PropertyChangedEventArgs e)
        {
            // Any selection change requests a recalculation, which is queued while the counter is
            // raised.
            if ( e.PropertyName == nameof(ListBoxEditItem.IsSelected)) CalculateBalance();
        }
        #endregion Commands

        #region Methods

        public override void isSwitchToView() { }

        /// <summary>
        /// Runs once the startup flag clears; the range is set through the fields, so the setters
        /// do not recalculate here.
        /// </summary>
        public override void ExecuteWhenViewReady()
        {
            base.ExecuteWhenViewReady();

            if (ShowCurrentYear)
            {
                // Calendar-year mode takes the whole year selected in ProgramInfo.
                _SDate = new DateTime(Convert.ToInt32( ProgramInfo.SelectedYear), 1, 1);
                _EDate = new DateTime(Convert.ToInt32( ProgramInfo.SelectedYear), 12, 31);
            }
            else
            {
                // Rolling mode goes back LookBackMonthCount months from now (one more if
                // IgnoreCurrentMonth is set), snaps to the first of that month, and ends
                // LookBackMonthCount months later. Example: on 15 May 2024 with 12 months this
                // gives 1 May 2023 to 1 May 2024, or 1 Apr 2023 to 1 Apr 2024 when the current
                // month is ignored.
                DateTime eDate = DateTime.Now.AddMonths(LookBackMonthCount * -1);
                if (IgnoreCurrentMonth) eDate = eDate.AddMonths(-1);
                _SDate = new DateTime(eDate.Year, eDate.Month, 1);
                eDate = _SDate.AddMonths(LookBackMonthCount);
                _EDate = new DateTime(eDate.Year, eDate.Month, 1);
                OnPropertyChanged(nameof(SDate));
                OnPropertyChanged(nameof(EDate));
            }
            // Building and selecting the user items can start the first calculation through
            // AvailableUser_SelectedChanged.
            ShowAvailableUsers();
            SelectUser(ProgramInfo.CurrentUser);
        }
        #endregion Methods


    }
}
