/*
 * Builds an A4 year report entirely in code. The constructor calls InitializeComponent, which
 * creates every band and builds the data labels through CreateLabel so they share one look and
 * take their text from an expression. Nested detail reports are tied to relation paths of the data
 * set, and the report's own Detail rows come from Summary.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using DevExpress.Utils;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports;
using DevExpress.XtraReports.UI;
using DevExpress.XtraCharts;

namespace Finanzmanager.ViewModel.Report
{
    /// <summary>
    /// Summary of one year. The data set (template AnnualReport) is handed in as DataSource:
    /// Summary (revenue, expenditure, remaining), BarElement (per month and kind), MajorCategory with
    /// its SubCategories, MonthlyOverview with its FinancialValues and BankAccountBalances, plus
    /// Captions and Bookmarks. The caller adds the parameters EnableBarChart, EnableCategorySummary
    /// and EnableMonthlySummary, which show or hide the bar chart and the two sub reports.
    /// </summary>
    public class AnnualReport : XtraReport
    {
        private IContainer components;

        private XRControlStyle Title;

        private XRControlStyle PageInfo;

        /// <summary>
        /// Prints the single Summary row: the totals of the year.
        /// </summary>
        private DetailBand Detail;

        private TopMarginBand TopMargin;

        private BottomMarginBand BottomMargin;

        private ReportHeaderBand ReportHeader;

        private XRLabel ReportTitle;

        /// <summary>
        /// Revenue and expenditure per month (BarElement), one series per kind.
        /// </summary>
        private XRChart BarChart;

        private XRLabel SummaryTitle;

        private XRLabel TotalRevenueCaption;

        private XRLabel TotalRevenue;

        private XRLabel TotalExpenditureCaption;

        private XRLabel TotalExpenditure;

        private XRLabel RemainingCaption;

        private XRLabel Remaining;

        private PageFooterBand PageFooter;

        private XRPageInfo XrPageInfo1;

        private XRPageInfo XrPageInfo2;

        /// <summary>
        /// Lists MajorCategory rows. It is hidden when EnableCategorySummary is false, and its
        /// Level 0 makes it print before MonthlySummaryReport.
        /// </summary>
        private DetailReportBand CategorySummaryReport;

        private ReportHeaderBand CategorySummaryHeader;

        private XRLabel CategorySummaryTitle;

        private DetailBand CategoryDetail;

        private XRLabel CategoryKind;

        private XRLabel CategoryName;

        private XRLabel CategoryValue;

        /// <summary>
        /// For each major category, follows the relation path to its SubCategory rows; the names
        /// are indented 25 units past the category name (175 against 150).
        /// </summary>
        private DetailReportBand SubCategoryReport;

        private DetailBand SubCategoryDetail;

        private XRLabel SubCategoryName;

        private XRLabel SubCategoryValue;

        /// <summary>
        /// Prints one block per MonthlyOverview row and is hidden when EnableMonthlySummary is
        /// false.
        /// </summary>
        private DetailReportBand MonthlySummaryReport;

        private ReportHeaderBand MonthlySummaryHeader;

        private XRLabel MonthlySummaryTitle;

        private DetailBand MonthDetail;

        private XRLabel MonthDate;

        private XRLabel MonthTotal;

        /// <summary>
        /// Level 0 prints a month's financial values before its bank account balances (Level 1),
        /// both below the month's date and total.
        /// </summary>
        private DetailReportBand FinancialValuesReport;

        private DetailBand FinancialValueDetail;

        private XRLabel FinancialValueName;

        private XRLabel FinancialValue;

        private XRLabel FinancialAlterationValue;

        private XRLabel FinancialAlterationPercentage;

        private DetailReportBand BankAccountBalancesReport;

        private ReportHeaderBand BankAccountBalancesHeader;

        private XRLabel BankAccountBalancesTitle;

        private DetailBand BankAccountBalanceDetail;

        private XRLabel BankAccountName;

        private XRLabel BankAccountBalance;

        private XRLabel BankAccountAlterationValue;

        private XRLabel BankAccountAlterationPercentage;

        public AnnualReport()
        {
            this.InitializeComponent();
        }

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// A label of the data row, placed in its band at x / y with the given width.
        /// </summary>
        private static XRLabel CreateLabel(string Name, string Expression, float X, float Y, float Width, string TextFormatString = null)
        {
            // Every data label gets Segoe UI 9.75, height 23 and a padding of 2 on the left and
            // right. Callers override these afterwards, as ReportTitle does with 15 bold and
            // height 33.
            var lLabel = new XRLabel
            {
                Name = Name,
                Font = new Font("Segoe UI", 9.75f),
                LocationFloat = new PointFloat(X, Y),
                Padding = new PaddingInfo(2, 2, 0, 0, 100f),
                SizeF = new SizeF(Width, 23f),
                TextFormatString = TextFormatString
            };
            // The expression is read from the band's current row before printing. For example,
            // [Revenue] in Detail reads Summary, and [Name] in SubCategoryDetail reads a
            // SubCategory row; a format such as {0:c2} then shows the value as currency.
            lLabel.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Text", Expression));
            return lLabel;
        }

        #region Designer generated code

        /// <summary>
        /// BeginInit and EndInit bracket the setup of the chart, its diagram, its label and the
        /// report itself.
        /// </summary>
        private void InitializeComponent()
        {
            #region InitializeComponent();

            this.components = new Container();
            XYDiagram xyDiagram = new XYDiagram();
            SideBySideBarSeriesLabel sideBySideBarSeriesLabel = new SideBySideBarSeriesLabel();
            this.Detail = new DetailBand();
            this.TopMargin = new TopMarginBand();
            this.BottomMargin = new BottomMarginBand();
            this.ReportHeader = new ReportHeaderBand();
            this.BarChart = new XRChart();
            this.PageFooter = new PageFooterBand();
            this.XrPageInfo1 = new XRPageInfo();
            this.XrPageInfo2 = new XRPageInfo();
            this.CategorySummaryReport = new DetailReportBand();
            this.CategorySummaryHeader = new ReportHeaderBand();
            this.CategoryDetail = new DetailBand();
            this.SubCategoryReport = new DetailReportBand();
            this.SubCategoryDetail = new DetailBand();
            this.MonthlySummaryReport = new DetailReportBand();
            this.MonthlySummaryHeader = new ReportHeaderBand();
            this.MonthDetail = new DetailBand();
            this.FinancialValuesReport = new DetailReportBand();
            this.FinancialValueDetail = new DetailBand();
            this.BankAccountBalancesReport = new DetailReportBand();
            this.BankAccountBalancesHeader = new ReportHeaderBand();
            this.BankAccountBalanceDetail = new DetailBand();
            this.Title = new XRControlStyle();
            this.PageInfo = new XRControlStyle();
            ((ISupportInitialize) this.BarChart).BeginInit();
            ((ISupportInitialize) xyDiagram).BeginInit();
            ((ISupportInitialize) sideBySideBarSeriesLabel).BeginInit();
            ((ISupportInitialize) this).BeginInit();
            //
            // ReportHeader: title and bar chart
            //
            this.ReportTitle = CreateLabel("ReportTitle", "[Captions.ReportTitle]", 0f, 6f, 677f);
            this.ReportTitle.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Bookmark", "[Bookmarks.ReportTitleBookmark]"));
            this.ReportTitle.Font = new Font("Segoe UI", 15f, FontStyle.Bold);
            this.ReportTitle.SizeF = new SizeF(677f, 33f);
            this.ReportTitle.StyleName = "Title";
            this.ReportTitle.StylePriority.UseFont = false;
            this.ReportTitle.TextAlignment = TextAlignment.MiddleCenter;
            this.BarChart.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Visible", "?EnableBarChart"));
            this.BarChart.AppearanceNameSerializable = "Nature Colors";
            this.BarChart.Borders = BorderSide.None;
            xyDiagram.AxisX.VisibleInPanesSerializable = "-1";
            xyDiagram.AxisY.VisibleInPanesSerializable = "-1";
            xyDiagram.DefaultPane.EnableAxisXScrolling = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisXZooming = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisYScrolling = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisYZooming = DefaultBoolean.False;
            this.BarChart.Diagram = xyDiagram;
            this.BarChart.Legend.AlignmentHorizontal = LegendAlignmentHorizontal.Left;
            this.BarChart.Legend.AlignmentVertical = LegendAlignmentVertical.BottomOutside;
            this.BarChart.Legend.Direction = LegendDirection.LeftToRight;
            this.BarChart.Legend.Name = "Default Legend";
            this.BarChart.Legend.Visibility = DefaultBoolean.True;
            this.BarChart.LocationFloat = new PointFloat(0f, 45f);
            this.BarChart.Name = "BarChart";
            this.BarChart.PaletteName = "Office 2013";
            this.BarChart.SeriesDataMember = "BarElement.SeriesName";
            this.BarChart.SeriesSerializable = new Series[0];
            this.BarChart.SeriesTemplate.ArgumentDataMember = "BarElement.Month";
            this.BarChart.SeriesTemplate.ArgumentScaleType = ScaleType.Qualitative;
            sideBySideBarSeriesLabel.Position = BarSeriesLabelPosition.Center;
            sideBySideBarSeriesLabel.ResolveOverlappingMode = ResolveOverlappingMode.Default;
            sideBySideBarSeriesLabel.TextPattern = "{V:c2}";
            this.BarChart.SeriesTemplate.Label = sideBySideBarSeriesLabel;
            this.BarChart.SeriesTemplate.LabelsVisibility = DefaultBoolean.False;
            this.BarChart.SeriesTemplate.SeriesDataMember = "BarElement.SeriesName";
            this.BarChart.SeriesTemplate.ValueDataMembersSerializable = "BarElement.Value";
            this.BarChart.SizeF = new SizeF(677f, 350f);
            this.ReportHeader.Controls.AddRange(new XRControl[] { this.ReportTitle, this.BarChart });
            this.ReportHeader.HeightF = 400f;
            this.ReportHeader.Name = "ReportHeader";
            //
            // Detail: the totals of the year (Summary)
            //
            this.SummaryTitle = CreateLabel("SummaryTitle", "[Captions.SummaryTitleLabel]", 0f, 0f, 677f);
            this.SummaryTitle.Font = new Font("Segoe UI", 12f, FontStyle.Bold);
            this.TotalRevenueCaption = CreateLabel("TotalRevenueCaption", "[Captions.TotalRevenueLabel]", 0f, 30f, 300f);
            this.TotalRevenue = CreateLabel("TotalRevenue", "[Revenue]", 300f, 30f, 150f, "{0:c2}");
            this.TotalExpenditureCaption = CreateLabel("TotalExpenditureCaption", "[Captions.TotalExpenditureLabel]", 0f, 53f, 300f);
            this.TotalExpenditure = CreateLabel("TotalExpenditure", "[Expenditure]", 300f, 53f, 150f, "{0:c2}");
            this.RemainingCaption = CreateLabel("RemainingCaption", "[Captions.RemainingLabel]", 0f, 76f, 300f);
            this.Remaining = CreateLabel("Remaining", "[Remaining]", 300f, 76f, 150f, "{0:c2}");
            this.Remaining.Font = new Font("Segoe UI", 9.75f, FontStyle.Bold);
            this.Detail.Controls.AddRange(new XRControl[]
            {
                this.SummaryTitle,
                this.TotalRevenueCaption,
                this.TotalRevenue,
                this.TotalExpenditureCaption,
                this.TotalExpenditure,
                this.RemainingCaption,
                this.Remaining
            });
            this.Detail.HeightF = 110f;
            this.Detail.Name = "Detail";
            this.TopMargin.Name = "TopMargin";
            this.BottomMargin.Name = "BottomMargin";
            //
            // CategorySummaryReport: major categories with their subcategories
            //
            this.CategorySummaryTitle = CreateLabel("CategorySummaryTitle", "[Captions.TitleCategorySummary]", 0f, 10f, 677f);
            this.CategorySummaryTitle.Font = new Font("Segoe UI", 12f, FontStyle.Bold);
            this.CategorySummaryHeader.Controls.Add(this.CategorySummaryTitle);
            this.CategorySummaryHeader.HeightF = 40f;
            this.CategorySummaryHeader.Name = "CategorySummaryHeader";
            this.CategoryKind = CreateLabel("CategoryKind", "[KindGroupName]", 0f, 0f, 150f);
            this.CategoryName = CreateLabel("CategoryName", "[Name]", 150f, 0f, 377f);
            this.CategoryName.Font = new Font("Segoe UI", 9.75f, FontStyle.Bold);
            this.CategoryValue = CreateLabel("CategoryValue", "[WholeCategory]", 527f, 0f, 150f, "{0:c2}");
            this.CategoryValue.TextAlignment = TextAlignment.MiddleRight;
            this.CategoryDetail.Controls.AddRange(new XRControl[] { this.CategoryKind, this.CategoryName, this.CategoryValue });
            this.CategoryDetail.HeightF = 23f;
            this.CategoryDetail.Name = "CategoryDetail";
            this.SubCategoryName = CreateLabel("SubCategoryName", "[Name]", 175f, 0f, 352f);
            this.SubCategoryValue = CreateLabel("SubCategoryValue", "[Value]", 527f, 0f, 150f, "{0:c2}");
            this.SubCategoryValue.TextAlignment = TextAlignment.MiddleRight;
            this.SubCategoryDetail.Controls.AddRange(new XRControl[] { this.SubCategoryName, this.SubCategoryValue });
            this.SubCategoryDetail.HeightF = 23f;
            this.SubCategoryDetail.Name = "SubCategoryDetail";
            this.SubCategoryReport.Bands.Add(this.SubCategoryDetail);
            this.SubCategoryReport.DataMember = "MajorCategory.MajorCategory_SubCategories.SubCategories_SubCategory";
            this.SubCategoryReport.Level = 0;
            this.SubCategoryReport.Name = "SubCategoryReport";
            this.CategorySummaryReport.Bands.AddRange(new Band[] { this.CategorySummaryHeader, this.CategoryDetail, this.SubCategoryReport });
            this.CategorySummaryReport.DataMember = "MajorCategory";
            this.CategorySummaryReport.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Visible", "?EnableCategorySummary"));
            this.CategorySummaryReport.Level = 0;
            this.CategorySummaryReport.Name = "CategorySummaryReport";
            //
            // MonthlySummaryReport: per month the total, the revenue and expenditure and the bank
            // account balances, each with its change to the month before
            //
            this.MonthlySummaryTitle = CreateLabel("MonthlySummaryTitle", "[Captions.TitleSubReportFinancialBalance]", 0f, 10f, 677f);
            this.MonthlySummaryTitle.Font = new Font("Segoe UI", 12f, FontStyle.Bold);
            this.MonthlySummaryHeader.Controls.Add(this.MonthlySummaryTitle);
            this.MonthlySummaryHeader.HeightF = 40f;
            this.MonthlySummaryHeader.Name = "MonthlySummaryHeader";
            this.MonthDate = CreateLabel("MonthDate", "[Date]", 0f, 5f, 377f, "{0:MMMM yyyy}");
            this.MonthDate.Font = new Font("Segoe UI", 9.75f, FontStyle.Bold);
            this.MonthTotal = CreateLabel("MonthTotal", "[Total]", 527f, 5f, 150f, "{0:c2}");
            this.MonthTotal.TextAlignment = TextAlignment.MiddleRight;
            this.MonthDetail.Controls.AddRange(new XRControl[] { this.MonthDate, this.MonthTotal });
            this.MonthDetail.HeightF = 28f;
            this.MonthDetail.Name = "MonthDetail";
            this.FinancialValueName = CreateLabel("FinancialValueName", "[Name]", 25f, 0f, 252f);
            this.FinancialValue = CreateLabel("FinancialValue", "[Value]", 277f, 0f, 150f, "{0:c2}");
            this.FinancialAlterationValue = CreateLabel("FinancialAlterationValue", "[AlterationValue]", 427f, 0f, 150f, "{0:c2}");
            this.FinancialAlterationPercentage = CreateLabel("FinancialAlterationPercentage", "[AlterationPercentage]", 577f, 0f, 100f, "{0:0.00} %");
            this.FinancialValueDetail.Controls.AddRange(new XRControl[] { this.FinancialValueName, this.FinancialValue, this.FinancialAlterationValue, this.FinancialAlterationPercentage });
            this.FinancialValueDetail.HeightF = 23f;
            this.FinancialValueDetail.Name = "FinancialValueDetail";
            this.FinancialValuesReport.Bands.Add(this.FinancialValueDetail);
            this.FinancialValuesReport.DataMember = "MonthlyOverview.MonthlyOverview_FinancialValues.FinancialValues_MonthlyOverviewDetailedValue";
            this.FinancialValuesReport.Level = 0;
            this.FinancialValuesReport.Name = "FinancialValuesReport";
            this.BankAccountBalancesTitle = CreateLabel("BankAccountBalancesTitle", "[Captions.TitleSubReportBankAccountBalance]", 25f, 0f, 652f);
            this.BankAccountBalancesTitle.Font = new Font("Segoe UI", 9.75f, FontStyle.Italic);
            this.BankAccountBalancesHeader.Controls.Add(this.BankAccountBalancesTitle);
            this.BankAccountBalancesHeader.HeightF = 23f;
            this.BankAccountBalancesHeader.Name = "BankAccountBalancesHeader";
            this.BankAccountName = CreateLabel("BankAccountName", "[Name]", 25f, 0f, 252f);
            this.BankAccountBalance = CreateLabel("BankAccountBalance", "[Value]", 277f, 0f, 150f, "{0:c2}");
            this.BankAccountAlterationValue = CreateLabel("BankAccountAlterationValue", "[AlterationValue]", 427f, 0f, 150f, "{0:c2}");
            this.BankAccountAlterationPercentage = CreateLabel("BankAccountAlterationPercentage", "[AlterationPercentage]", 577f, 0f, 100f, "{0:0.00} %");
            this.BankAccountBalanceDetail.Controls.AddRange(new XRControl[] { this.BankAccountName, this.BankAccountBalance, this.BankAccountAlterationValue, this.BankAccountAlterationPercentage });
            this.BankAccountBalanceDetail.HeightF = 23f;
            this.BankAccountBalanceDetail.Name = "BankAccountBalanceDetail";
            this.BankAccountBalancesReport.Bands.AddRange(new Band[] { this.BankAccountBalancesHeader, this.BankAccountBalanceDetail });
            this.BankAccountBalancesReport.DataMember = "MonthlyOverview.MonthlyOverview_BankAccountBalances.BankAccountBalances_MonthlyOverviewDetailedValue";
            this.BankAccountBalancesReport.Level = 1;
            this.BankAccountBalancesReport.Name = "BankAccountBalancesReport";
            this.MonthlySummaryReport.Bands.AddRange(new Band[] { this.MonthlySummaryHeader, this.MonthDetail, this.FinancialValuesReport, this.BankAccountBalancesReport });
            this.MonthlySummaryReport.DataMember = "MonthlyOverview";
            this.MonthlySummaryReport.ExpressionBindings.Add(new ExpressionBinding("BeforePrint", "Visible", "?EnableMonthlySummary"));
            this.MonthlySummaryReport.Level = 1;
            this.MonthlySummaryReport.Name = "MonthlySummaryReport";
            //
            // PageFooter
            //
            this.XrPageInfo1.Font = new Font("Segoe UI", 9f, FontStyle.Bold);
            this.XrPageInfo1.LocationFloat = new PointFloat(6f, 6f);
            this.XrPageInfo1.Name = "XrPageInfo1";
            this.XrPageInfo1.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.XrPageInfo1.PageInfo = DevExpress.XtraPrinting.PageInfo.DateTime;
            this.XrPageInfo1.SizeF = new SizeF(313f, 23f);
            this.XrPageInfo1.StyleName = "PageInfo";
            this.XrPageInfo2.Font = new Font("Segoe UI", 9f, FontStyle.Bold);
            this.XrPageInfo2.LocationFloat = new PointFloat(377f, 6f);
            this.XrPageInfo2.Name = "XrPageInfo2";
            this.XrPageInfo2.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.XrPageInfo2.SizeF = new SizeF(300f, 23f);
            this.XrPageInfo2.StyleName = "PageInfo";
            this.XrPageInfo2.TextAlignment = TextAlignment.TopRight;
            this.XrPageInfo2.TextFormatString = "Page {0} of {1}";
            this.PageFooter.Controls.AddRange(new XRControl[] { this.XrPageInfo1, this.XrPageInfo2 });
            this.PageFooter.HeightF = 29f;
            this.PageFooter.Name = "PageFooter";
            //
            // Styles
            //
            this.Title.BackColor = Color.Transparent;
            this.Title.BorderColor = Color.Black;
            this.Title.Borders = BorderSide.None;
            this.Title.BorderWidth = 1f;
            this.Title.Font = new Font("Times New Roman", 20f, FontStyle.Bold);
            this.Title.ForeColor = Color.Maroon;
            this.Title.Name = "Title";
            this.PageInfo.BackColor = Color.Transparent;
            this.PageInfo.BorderColor = Color.Black;
            this.PageInfo.Borders = BorderSide.None;
            this.PageInfo.BorderWidth = 1f;
            this.PageInfo.Font = new Font("Times New Roman", 10f, FontStyle.Bold);
            this.PageInfo.ForeColor = Color.Black;
            this.PageInfo.Name = "PageInfo";
            //
            // AnnualReport
            //
            this.Bands.AddRange(new Band[]
            {
                this.Detail,
                this.TopMargin,
                this.BottomMargin,
                this.ReportHeader,
                this.PageFooter,
                this.CategorySummaryReport,
                this.MonthlySummaryReport
            });
            this.DataMember = "Summary";
            this.Margins = new Margins(100, 50, 100, 100);
            this.PageHeight = 1169;
            this.PageWidth = 827;
            this.PaperKind = PaperKind.A4;
            this.ScriptLanguage = ScriptLanguage.VisualBasic;
            this.StyleSheet.AddRange(new XRControlStyle[]
            {
                this.Title,
                this.PageInfo
            });
            this.StyleSheetPath = "";
            this.Version = "19.2";
            ((ISupportInitialize) xyDiagram).EndInit();
            ((ISupportInitialize) sideBySideBarSeriesLabel).EndInit();
            ((ISupportInitialize) this.BarChart).EndInit();
            ((ISupportInitialize) this).EndInit();

            #endregion
        }

        #endregion
    }
}
