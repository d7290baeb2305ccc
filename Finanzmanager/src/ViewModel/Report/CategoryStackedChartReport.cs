/*
 * Prints an A4 report with a title and subtitle from Captions, a group band holding a stacked bar
 * chart, and a footer with the print date and page numbers. The chart reads the ChartElement rows
 * itself and forms one series per subcategory. The zero-height detail band adds nothing visible.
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
    /// Category chart with one bar per major category, stacked from its subcategories. The data
    /// set (template CategoryChart) is handed in as DataSource: ChartElement rows with Name (major
    /// category), Series (subcategory) and Value, plus Captions and Bookmarks.
    /// </summary>
    public class CategoryStackedChartReport : XtraReport
    {
        private IContainer components;

        private XRControlStyle PageInfo;

        /// <summary>
        /// Kept at zero height; the chart draws all ChartElement rows at once.
        /// </summary>
        private DetailBand Detail;

        private TopMarginBand TopMargin;

        private BottomMarginBand BottomMargin;

        private PageFooterBand PageFooterBand1;

        private XRPageInfo XrPageInfo1;

        private XRPageInfo XrPageInfo2;

        private ReportHeaderBand ReportHeader;

        private XRLabel ReportSubTitle;

        private XRLabel ReportTitle;

        private GroupHeaderBand ChartGroup;

        /// <summary>
        /// One series per subcategory (ChartElement.Series), stacked on the horizontal bar of its
        /// major category (ChartElement.Name); the legend names the subcategories.
        /// </summary>
        private XRChart CategoryChart;

        private XRControlStyle Title;

        public CategoryStackedChartReport()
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

        #region Designer generated code

        /// <summary>
        /// The diagram is rotated, so the bars run horizontally with the major categories on the
        /// vertical axis. Each segment shows its value at its centre as currency with two decimals
        /// ({V:c2}); for example, 12.5 prints as 12.50 in the current culture's currency format.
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
            this.PageFooterBand1 = new PageFooterBand();
            this.XrPageInfo1 = new XRPageInfo();
            this.XrPageInfo2 = new XRPageInfo();
            this.ReportHeader = new ReportHeaderBand();
            this.ReportSubTitle = new XRLabel();
            this.ReportTitle = new XRLabel();
            this.ChartGroup = new GroupHeaderBand();
            this.CategoryChart = new XRChart();
            this.Title = new XRControlStyle();
            this.PageInfo = new XRControlStyle();
            ((ISupportInitialize) this.CategoryChart).BeginInit();
            ((ISupportInitialize) xyDiagram).BeginInit();
            ((ISupportInitialize) sideBySideBarSeriesLabel).BeginInit();
            ((ISupportInitialize) this).BeginInit();
            this.Detail.HeightF = 0f;
            this.Detail.Name = "Detail";
            this.Detail.Padding = new PaddingInfo(0, 0, 0, 0, 100f);
            this.Detail.TextAlignment = TextAlignment.TopLeft;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100f);
            this.TopMargin.TextAlignment = TextAlignment.TopLeft;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new PaddingInfo(0, 0, 0, 0, 100f);
            this.BottomMargin.TextAlignment = TextAlignment.TopLeft;
            this.PageFooterBand1.Controls.AddRange(new XRControl[]
            {
                this.XrPageInfo1,
                this.XrPageInfo2
            });
            this.PageFooterBand1.HeightF = 29.00001f;
            this.PageFooterBand1.Name = "PageFooterBand1";
            this.XrPageInfo1.Font = new Font("Segoe UI", 9f, FontStyle.Bold);
            this.XrPageInfo1.LocationFloat = new PointFloat(6f, 6f);
            this.XrPageInfo1.Name = "XrPageInfo1";
            this.XrPageInfo1.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.XrPageInfo1.PageInfo = DevExpress.XtraPrinting.PageInfo.DateTime;
            this.XrPageInfo1.SizeF = new SizeF(313f, 23f);
            this.XrPageInfo1.StyleName = "PageInfo";
            this.XrPageInfo1.StylePriority.UseFont = false;
            this.XrPageInfo2.Font = new Font("Segoe UI", 9f, FontStyle.Bold);
            this.XrPageInfo2.LocationFloat = new PointFloat(377.0001f, 6.00001f);
            this.XrPageInfo2.Name = "XrPageInfo2";
            this.XrPageInfo2.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.XrPageInfo2.SizeF = new SizeF(300f, 23f);
            this.XrPageInfo2.StyleName = "PageInfo";
            this.XrPageInfo2.StylePriority.UseFont = false;
            this.XrPageInfo2.TextAlignment = TextAlignment.TopRight;
            this.XrPageInfo2.TextFormatString = "Page {0} of {1}";
            this.ReportHeader.Controls.AddRange(new XRControl[]
            {
                this.ReportSubTitle,
                this.ReportTitle
            });
            this.ReportHeader.HeightF = 68.70833f;
            this.ReportHeader.Name = "ReportHeader";
            this.ReportSubTitle.ExpressionBindings.AddRange(new ExpressionBinding[]
            {
                new ExpressionBinding("BeforePrint", "Text", "[Captions.ReportSubTitle]")
            });
            this.ReportSubTitle.Font = new Font("Segoe UI", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.ReportSubTitle.LocationFloat = new PointFloat(0f, 39f);
            this.ReportSubTitle.Name = "ReportSubTitle";
            this.ReportSubTitle.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.ReportSubTitle.SizeF = new SizeF(676.9999f, 23f);
            this.ReportSubTitle.StylePriority.UseFont = false;
            this.ReportSubTitle.StylePriority.UseTextAlignment = false;
            this.ReportSubTitle.TextAlignment = TextAlignment.MiddleCenter;
            this.ReportTitle.ExpressionBindings.AddRange(new ExpressionBinding[]
            {
                new ExpressionBinding("BeforePrint", "Text", "[Captions.ReportTitle]"),
                new ExpressionBinding("BeforePrint", "Bookmark", "[Bookmarks.ReportTitleBookmark]")
            });
            this.ReportTitle.Font = new Font("Segoe UI", 15f, FontStyle.Bold);
            this.ReportTitle.ForeColor = Color.Black;
            this.ReportTitle.LocationFloat = new PointFloat(0f, 6.00001f);
            this.ReportTitle.Name = "ReportTitle";
            this.ReportTitle.Padding = new PaddingInfo(2, 2, 0, 0, 100f);
            this.ReportTitle.SizeF = new SizeF(677.0001f, 33f);
            this.ReportTitle.StyleName = "Title";
            this.ReportTitle.StylePriority.UseFont = false;
            this.ReportTitle.StylePriority.UseForeColor = false;
            this.ReportTitle.StylePriority.UseTextAlignment = false;
            this.ReportTitle.TextAlignment = TextAlignment.MiddleCenter;
            this.ChartGroup.Controls.AddRange(new XRControl[]
            {
                this.CategoryChart
            });
            this.ChartGroup.HeightF = 789.125f;
            this.ChartGroup.Name = "ChartGroup";
            this.CategoryChart.AppearanceNameSerializable = "Nature Colors";
            this.CategoryChart.BorderColor = Color.Black;
            this.CategoryChart.Borders = BorderSide.None;
            xyDiagram.AxisX.VisibleInPanesSerializable = "-1";
            xyDiagram.AxisY.VisibleInPanesSerializable = "-1";
            xyDiagram.DefaultPane.EnableAxisXScrolling = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisXZooming = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisYScrolling = DefaultBoolean.False;
            xyDiagram.DefaultPane.EnableAxisYZooming = DefaultBoolean.False;
            xyDiagram.LabelsResolveOverlappingMinIndent = 10;
            xyDiagram.Rotated = true;
            this.CategoryChart.Diagram = xyDiagram;
            this.CategoryChart.Legend.AlignmentHorizontal = LegendAlignmentHorizontal.Left;
            this.CategoryChart.Legend.AlignmentVertical = LegendAlignmentVertical.BottomOutside;
            this.CategoryChart.Legend.Direction = LegendDirection.LeftToRight;
            this.CategoryChart.Legend.EquallySpacedItems = false;
            this.CategoryChart.Legend.Name = "Default Legend";
            this.CategoryChart.Legend.Visibility = DefaultBoolean.True;
            this.CategoryChart.LocationFloat = new PointFloat(0f, 10.00001f);
            this.CategoryChart.Name = "CategoryChart";
            this.CategoryChart.PaletteName = "Office 2013";
            this.CategoryChart.SeriesDataMember = "ChartElement.Series";
            this.CategoryChart.SeriesSerializable = new Series[0];
            this.CategoryChart.SeriesTemplate.ArgumentDataMember = "ChartElement.Name";
            this.CategoryChart.SeriesTemplate.ArgumentScaleType = ScaleType.Qualitative;
            sideBySideBarSeriesLabel.LineVisibility = DefaultBoolean.True;
            sideBySideBarSeriesLabel.Position = BarSeriesLabelPosition.Center;
            sideBySideBarSeriesLabel.ResolveOverlappingMode = ResolveOverlappingMode.Default;
            sideBySideBarSeriesLabel.TextPattern = "{V:c2}";
            this.CategoryChart.SeriesTemplate.Label = sideBySideBarSeriesLabel;
            this.CategoryChart.SeriesTemplate.LabelsVisibility = DefaultBoolean.True;
            this.CategoryChart.SeriesTemplate.SeriesDataMember = "ChartElement.Series";
            this.CategoryChart.SeriesTemplate.ValueDataMembersSerializable = "ChartElement.Value";
            this.CategoryChart.SeriesTemplate.View = new StackedBarSeriesView();
            this.CategoryChart.SizeF = new SizeF(677.0001f, 769.1248f);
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
            this.Bands.AddRange(new Band[]
            {
                this.Detail,
                this.TopMargin,
                this.BottomMargin,
                this.PageFooterBand1,
                this.ReportHeader,
                this.ChartGroup
            });
            this.DataMember = "ChartElement";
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
            ((ISupportInitialize) this.CategoryChart).EndInit();
            ((ISupportInitialize) this).EndInit();

            #endregion
        }

        #endregion
    }
}
