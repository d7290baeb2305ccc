namespace Finanzmanager.ViewModel.Report {
    
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using DevExpress.XtraReports.UI;
    using DevExpress.XtraPrinting;
    using DevExpress.XtraReports.Parameters;
    
    
    public class BookingReport : DevExpress.XtraReports.UI.XtraReport {
        private IContainer components = null;

        private DetailBand BookingDetails;
        private XRTable DetailTable;
        private XRTableRow DetailTableRow;
        private XRTableCell TableCellDate;
        private XRTableCell TableCellAmount;
        private XRTableCell TableCellBankAccount;
        private XRTableCell TableCellPurpose;
        private XRTableCell TableCellCategory;
        private XRTableCell TableCellNotice;
        private TopMarginBand TopMargin;
        private BottomMarginBand BottomMargin;
        private PageHeaderBand PageHeader;
        private GroupFooterBand GroupFooterMonthSummary;
        private XRLabel SummaryLabel;
        private GroupHeaderBand GroupHeaderKind;
        private XRLabel XrLabel1;
        private XRLabel GroupMonthKind_KindLabel;
        private ReportHeaderBand ReportHeader;
        private XRLabel ReportTitleLabel;
        private PageFooterBand PageFooter;
        private XRPageInfo XrPageInfo1;
        private XRPageInfo XrPageInfo2;
        private DetailReportBand SplitEntries_DetailReport;
        private DetailBand Detail1;
        private DetailReportBand SplitEntries_Collection;
        private DetailBand SplitEntries_DetailTableBand;
        private XRTable SplitEntriesTable;
        private XRTableRow SplitEntryRow;
        private XRTableCell SplitEntryTableCellPurpose;
        private XRTableCell SplitEntryTableCellCategory;
        private XRTableCell SplitEntryTableCellNotice;
        private GroupHeaderBand GroupHeaderMonth;
        private XRLabel GroupHeaderMonth_MonthLabel;
        private XRControlStyle Title;
        private XRControlStyle FieldCaption;
        private XRControlStyle PageInfo;
        private XRControlStyle DataField;
        private XRControlStyle XrControlStyle1;
        private XRControlStyle XrControlStyle2;
        private XRControlStyle XrControlStyle3;
        private XRControlStyle XrControlStyleSplit1;
        private XRControlStyle XrControlStyleSplit2;
        private XRControlStyle XrControlStyleSplit3;
        private CalculatedField CalculatedFieldMonthYear;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportDateColumnIsVisible;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportAmountColumnIsVisible;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportBankAccountColumnIsVisible;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportPurposeColumnIsVisible;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportCategoryColumnIsVisible;
        private DevExpress.XtraReports.Parameters.Parameter BookingReportNoticeColumnIsVisible;
        private XRTable ColumnTable;
        private XRTableRow ColumnTableRow;
        private XRTableCell TableCellColumnDate;
        private XRTableCell TableCellColumnAmount;
        private XRTableCell TableCellColumnBankAccount;
        private XRTableCell TableCellColumnPurpose;
        private XRTableCell TableCellColumnCategory;
        private XRTableCell TableCellColumnNotice;
        private XRControlStyle XrColumnControlStyle4;
        private XRTableCell SplitEntryTableCellAmount;
        
        private static System.Collections.Generic.Dictionary<object, System.Double> SummaryLabelDictionary = new System.Collections.Generic.Dictionary<object, double>();
        
        public BookingReport() {
            InitializeComponent();
        }

        public void BookingReport_BeforePrint(object sender, System.Drawing.Printing.PrintEventArgs e) {
            try {
                VerifyGroupKind_VisibleState();
            }
            catch (System.Exception) {
            }
        }

        private void VerifyGroupKind_VisibleState() {
            if (!System.Convert.ToBoolean(this.Parameters["EnableKindGrouping"].Value)) {
                if (this.Bands.Contains(this.GroupHeaderKind)) {
                    this.Bands.Remove(this.GroupHeaderKind);
                }
            }
            else {
                if (!this.Bands.Contains(this.GroupHeaderKind)) {
                    this.Bands.Add(this.GroupHeaderKind);
                }
            }
        }

        public void XrLabel_BeforePrint(object o, System.Drawing.Printing.PrintEventArgs e) {
            try {
                System.String text = this.GetCurrentColumnValue("ForeColor") != null ? this.GetCurrentColumnValue("ForeColor").ToString() : "";
                if (!string.IsNullOrEmpty(text) && o is XRLabel) {
                    System.Windows.Media.Color color = Finanzmanager.Classes.Functions.Converter.HexCodeToColor.FromHTML(text);
                    (o as XRLabel).ForeColor = System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B);
                }
            }
            catch {
            }
        }
        
        private void SummaryLabel_SummaryCalculated(object sender, TextFormatEventArgs e) {
            try {
                double value = System.Double.Parse(e.Value.ToString());
                if (!SummaryLabelDictionary.ContainsKey(e.Text)) {
                    SummaryLabelDictionary.Add(e.Text, value);
                }
            }
            catch {
            }
        }
        
        private void SummaryLabel_PrintOnPage(object sender, PrintOnPageEventArgs e) {
            if (SummaryLabelDictionary.ContainsKey((sender as XRLabel).Text)) {
                var summaryValue = SummaryLabelDictionary[(sender as XRLabel).Text];
                if (summaryValue < 0)
                    (sender as XRLabel).ForeColor = System.Drawing.Color.FromArgb(255, 238, 17, 17);
                else if (summaryValue > 0) {
                    (sender as XRLabel).ForeColor = System.Drawing.Color.FromArgb(255, 51, 156, 39);
                }
                else {
                    (sender as XRLabel).ForeColor = System.Drawing.Color.FromArgb(255, 0, 0, 0);
                    return;
                }
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            DevExpress.XtraReports.UI.XRSummary xrSummary1 = new DevExpress.XtraReports.UI.XRSummary();
            DevExpress.XtraReports.UI.XRSummary xrSummary2 = new DevExpress.XtraReports.UI.XRSummary();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BookingReport));
            this.BookingDetails = new DevExpress.XtraReports.UI.DetailBand();
            this.DetailTable = new DevExpress.XtraReports.UI.XRTable();
            this.DetailTableRow = new DevExpress.XtraReports.UI.XRTableRow();
            this.TableCellDate = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellAmount = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellBankAccount = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellPurpose = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellCategory = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellNotice = new DevExpress.XtraReports.UI.XRTableCell();
            this.TopMargin = new DevExpress.XtraReports.UI.TopMarginBand();
            this.BottomMargin = new DevExpress.XtraReports.UI.BottomMarginBand();
            this.PageHeader = new DevExpress.XtraReports.UI.PageHeaderBand();
            this.ColumnTable = new DevExpress.XtraReports.UI.XRTable();
            this.ColumnTableRow = new DevExpress.XtraReports.UI.XRTableRow();
            this.TableCellColumnDate = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellColumnAmount = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellColumnBankAccount = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellColumnPurpose = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellColumnCategory = new DevExpress.XtraReports.UI.XRTableCell();
            this.TableCellColumnNotice = new DevExpress.XtraReports.UI.XRTableCell();
            this.GroupFooterMonthSummary = new DevExpress.XtraReports.UI.GroupFooterBand();
            this.SummaryLabel = new DevExpress.XtraReports.UI.XRLabel();
            this.GroupHeaderKind = new DevExpress.XtraReports.UI.GroupHeaderBand();
            this.XrLabel1 = new DevExpress.XtraReports.UI.XRLabel();
            this.GroupMonthKind_KindLabel = new DevExpress.XtraReports.UI.XRLabel();
            this.ReportHeader = new DevExpress.XtraReports.UI.ReportHeaderBand();
            this.ReportTitleLabel = new DevExpress.XtraReports.UI.XRLabel();
            this.PageFooter = new DevExpress.XtraReports.UI.PageFooterBand();
            this.XrPageInfo1 = new DevExpress.XtraReports.UI.XRPageInfo();
            this.XrPageInfo2 = new DevExpress.XtraReports.UI.XRPageInfo();
            this.SplitEntries_DetailReport = new DevExpress.XtraReports.UI.DetailReportBand();
            this.Detail1 = new DevExpress.XtraReports.UI.DetailBand();
            this.SplitEntries_Collection = new DevExpress.XtraReports.UI.DetailReportBand();
            this.SplitEntries_DetailTableBand = new DevExpress.XtraReports.UI.DetailBand();
            this.SplitEntriesTable = new DevExpress.XtraReports.UI.XRTable();
            this.SplitEntryRow = new DevExpress.XtraReports.UI.XRTableRow();
            this.SplitEntryTableCellAmount = new DevExpress.XtraReports.UI.XRTableCell();
            this.SplitEntryTableCellPurpose = new DevExpress.XtraReports.UI.XRTableCell();
            this.SplitEntryTableCellCategory = new DevExpress.XtraReports.UI.XRTableCell();
            this.SplitEntryTableCellNotice = new DevExpress.XtraReports.UI.XRTableCell();
            this.GroupHeaderMonth = new DevExpress.XtraReports.UI.GroupHeaderBand();
            this.GroupHeaderMonth_MonthLabel = new DevExpress.XtraReports.UI.XRLabel();
            this.Title = new DevExpress.XtraReports.UI.XRControlStyle();
            this.FieldCaption = new DevExpress.XtraReports.UI.XRControlStyle();
            this.PageInfo = new DevExpress.XtraReports.UI.XRControlStyle();
            this.DataField = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyle1 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyle2 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyle3 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyleSplit1 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyleSplit2 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.XrControlStyleSplit3 = new DevExpress.XtraReports.UI.XRControlStyle();
            this.CalculatedFieldMonthYear = new DevExpress.XtraReports.UI.CalculatedField();
            this.BookingReportDateColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.BookingReportAmountColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.BookingReportBankAccountColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.BookingReportPurposeColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.BookingReportCategoryColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.BookingReportNoticeColumnIsVisible = new DevExpress.XtraReports.Parameters.Parameter();
            this.XrColumnControlStyle4 = new DevExpress.XtraReports.UI.XRControlStyle();
            ((System.ComponentModel.ISupportInitialize)(this.DetailTable)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.ColumnTable)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.SplitEntriesTable)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            // 
            // BookingDetails
            // 
            this.BookingDetails.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.DetailTable});
            this.BookingDetails.Dpi = 96F;
            this.BookingDetails.HeightF = 24F;
            this.BookingDetails.Name = "BookingDetails";
            this.BookingDetails.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            this.BookingDetails.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // DetailTable
            // 
            this.DetailTable.BorderColor = System.Drawing.Color.Gainsboro;
            this.DetailTable.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.DetailTable.Dpi = 96F;
            this.DetailTable.EvenStyleName = "XrControlStyle2";
            this.DetailTable.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.DetailTable.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.DetailTable.Name = "DetailTable";
            this.DetailTable.OddStyleName = "XrControlStyle1";
            this.DetailTable.Padding = new DevExpress.XtraPrinting.PaddingInfo(5, 5, 5, 5, 96F);
            this.DetailTable.ProcessHiddenCellMode = DevExpress.XtraReports.UI.ProcessHiddenCellMode.ResizeCellsProportionally;
            this.DetailTable.Rows.AddRange(new DevExpress.XtraReports.UI.XRTableRow[] {
            this.DetailTableRow});
            this.DetailTable.SizeF = new System.Drawing.SizeF(697.0001F, 24F);
            this.DetailTable.StyleName = "XrControlStyle3";
            this.DetailTable.StylePriority.UseBorderDashStyle = false;
            this.DetailTable.StylePriority.UseBorderWidth = false;
            this.DetailTable.StylePriority.UseFont = false;
            this.DetailTable.StylePriority.UseForeColor = false;
            this.DetailTable.StylePriority.UsePadding = false;
            this.DetailTable.StylePriority.UseTextAlignment = false;
            this.DetailTable.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // DetailTableRow
            // 
            this.DetailTableRow.Cells.AddRange(new DevExpress.XtraReports.UI.XRTableCell[] {
            this.TableCellDate,
            this.TableCellAmount,
            this.TableCellBankAccount,
            this.TableCellPurpose,
            this.TableCellCategory,
            this.TableCellNotice});
            this.DetailTableRow.Dpi = 96F;
            this.DetailTableRow.Name = "DetailTableRow";
            this.DetailTableRow.Weight = 11.5D;
            // 
            // TableCellDate
            // 
            this.TableCellDate.Dpi = 96F;
            this.TableCellDate.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Date]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportDateColumnIsVisible, true, false)")});
            this.TableCellDate.Name = "TableCellDate";
            this.TableCellDate.StylePriority.UseFont = false;
            this.TableCellDate.StylePriority.UseTextAlignment = false;
            this.TableCellDate.Tag = "Date";
            this.TableCellDate.Text = "TableCellDate";
            this.TableCellDate.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellDate.TextFormatString = "{0:dd.MM.yyyy}";
            this.TableCellDate.Weight = 0.44764952048277246D;
            this.TableCellDate.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TableCellAmount
            // 
            this.TableCellAmount.Dpi = 96F;
            this.TableCellAmount.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Amount]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportAmountColumnIsVisible, true, false)")});
            this.TableCellAmount.Name = "TableCellAmount";
            this.TableCellAmount.StylePriority.UseTextAlignment = false;
            this.TableCellAmount.Tag = "Amount";
            this.TableCellAmount.Text = "TableCellAmount";
            this.TableCellAmount.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight;
            this.TableCellAmount.TextFormatString = "{0:c2}";
            this.TableCellAmount.Weight = 0.46869616059245983D;
            this.TableCellAmount.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TableCellBankAccount
            // 
            this.TableCellBankAccount.CanShrink = true;
            this.TableCellBankAccount.Dpi = 96F;
            this.TableCellBankAccount.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[BankAccount]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportBankAccountColumnIsVisible, true, false)")});
            this.TableCellBankAccount.Name = "TableCellBankAccount";
            this.TableCellBankAccount.Tag = "BankAccount";
            this.TableCellBankAccount.Text = "TableCellBankAccount";
            this.TableCellBankAccount.Weight = 0.47750361989158524D;
            this.TableCellBankAccount.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TableCellPurpose
            // 
            this.TableCellPurpose.Dpi = 96F;
            this.TableCellPurpose.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Purpose]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportPurposeColumnIsVisible, true, false)")});
            this.TableCellPurpose.Name = "TableCellPurpose";
            this.TableCellPurpose.StylePriority.UseTextAlignment = false;
            this.TableCellPurpose.Tag = "Purpose";
            this.TableCellPurpose.Text = "TableCellPurpose";
            this.TableCellPurpose.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            this.TableCellPurpose.Weight = 0.6722079254991238D;
            this.TableCellPurpose.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TableCellCategory
            // 
            this.TableCellCategory.Dpi = 96F;
            this.TableCellCategory.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Category]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportCategoryColumnIsVisible, true, false)")});
            this.TableCellCategory.Name = "TableCellCategory";
            this.TableCellCategory.StylePriority.UseTextAlignment = false;
            this.TableCellCategory.Tag = "Category";
            this.TableCellCategory.Text = "TableCellCategory";
            this.TableCellCategory.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            this.TableCellCategory.Weight = 0.7132810351015244D;
            this.TableCellCategory.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TableCellNotice
            // 
            this.TableCellNotice.CanShrink = true;
            this.TableCellNotice.Dpi = 96F;
            this.TableCellNotice.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Notice]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportNoticeColumnIsVisible, true, false)")});
            this.TableCellNotice.Name = "TableCellNotice";
            this.TableCellNotice.StylePriority.UseTextAlignment = false;
            this.TableCellNotice.Tag = "Notice";
            this.TableCellNotice.Text = "TableCellNotice";
            this.TableCellNotice.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            this.TableCellNotice.TextTrimming = System.Drawing.StringTrimming.Word;
            this.TableCellNotice.Weight = 0.45182163684197074D;
            this.TableCellNotice.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // TopMargin
            // 
            this.TopMargin.Dpi = 96F;
            this.TopMargin.HeightF = 47F;
            this.TopMargin.Name = "TopMargin";
            this.TopMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            this.TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // BottomMargin
            // 
            this.BottomMargin.Dpi = 96F;
            this.BottomMargin.HeightF = 29F;
            this.BottomMargin.Name = "BottomMargin";
            this.BottomMargin.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            this.BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft;
            // 
            // PageHeader
            // 
            this.PageHeader.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.PageHeader.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.PageHeader.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.ColumnTable});
            this.PageHeader.Dpi = 96F;
            this.PageHeader.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.PageHeader.HeightF = 24F;
            this.PageHeader.Name = "PageHeader";
            this.PageHeader.Padding = new DevExpress.XtraPrinting.PaddingInfo(5, 5, 5, 5, 96F);
            this.PageHeader.StylePriority.UseBorderColor = false;
            this.PageHeader.StylePriority.UseBorders = false;
            this.PageHeader.StylePriority.UseFont = false;
            this.PageHeader.StylePriority.UsePadding = false;
            // 
            // ColumnTable
            // 
            this.ColumnTable.BorderColor = System.Drawing.Color.Gainsboro;
            this.ColumnTable.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.ColumnTable.Dpi = 96F;
            this.ColumnTable.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.ColumnTable.LocationFloat = new DevExpress.Utils.PointFloat(4.577637E-05F, 0F);
            this.ColumnTable.Name = "ColumnTable";
            this.ColumnTable.Padding = new DevExpress.XtraPrinting.PaddingInfo(5, 5, 5, 5, 96F);
            this.ColumnTable.ProcessHiddenCellMode = DevExpress.XtraReports.UI.ProcessHiddenCellMode.ResizeCellsProportionally;
            this.ColumnTable.Rows.AddRange(new DevExpress.XtraReports.UI.XRTableRow[] {
            this.ColumnTableRow});
            this.ColumnTable.SizeF = new System.Drawing.SizeF(697.0001F, 24F);
            this.ColumnTable.StyleName = "XrColumnControlStyle4";
            this.ColumnTable.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // ColumnTableRow
            // 
            this.ColumnTableRow.Borders = DevExpress.XtraPrinting.BorderSide.All;
            this.ColumnTableRow.Cells.AddRange(new DevExpress.XtraReports.UI.XRTableCell[] {
            this.TableCellColumnDate,
            this.TableCellColumnAmount,
            this.TableCellColumnBankAccount,
            this.TableCellColumnPurpose,
            this.TableCellColumnCategory,
            this.TableCellColumnNotice});
            this.ColumnTableRow.Dpi = 96F;
            this.ColumnTableRow.Name = "ColumnTableRow";
            this.ColumnTableRow.StylePriority.UseBorders = false;
            this.ColumnTableRow.Weight = 11.5D;
            // 
            // TableCellColumnDate
            // 
            this.TableCellColumnDate.Dpi = 96F;
            this.TableCellColumnDate.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportDateColumnIsVisible, true, false)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColDate]")});
            this.TableCellColumnDate.Name = "TableCellColumnDate";
            this.TableCellColumnDate.StylePriority.UseBorders = false;
            this.TableCellColumnDate.StylePriority.UseTextAlignment = false;
            this.TableCellColumnDate.Text = "TableCellDate";
            this.TableCellColumnDate.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellColumnDate.Weight = 0.44764952048277246D;
            // 
            // TableCellColumnAmount
            // 
            this.TableCellColumnAmount.Dpi = 96F;
            this.TableCellColumnAmount.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColAmount]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportAmountColumnIsVisible, true, false)")});
            this.TableCellColumnAmount.Name = "TableCellColumnAmount";
            this.TableCellColumnAmount.StylePriority.UseTextAlignment = false;
            this.TableCellColumnAmount.Text = "TableCellAmount";
            this.TableCellColumnAmount.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellColumnAmount.Weight = 0.46869616059245983D;
            // 
            // TableCellColumnBankAccount
            // 
            this.TableCellColumnBankAccount.CanShrink = true;
            this.TableCellColumnBankAccount.Dpi = 96F;
            this.TableCellColumnBankAccount.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColBankAccount]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportBankAccountColumnIsVisible, true, false)")});
            this.TableCellColumnBankAccount.Name = "TableCellColumnBankAccount";
            this.TableCellColumnBankAccount.Text = "TableCellBankAccount";
            this.TableCellColumnBankAccount.Weight = 0.47750361989158524D;
            // 
            // TableCellColumnPurpose
            // 
            this.TableCellColumnPurpose.Dpi = 96F;
            this.TableCellColumnPurpose.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColPurpose]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportPurposeColumnIsVisible, true, false)")});
            this.TableCellColumnPurpose.Name = "TableCellColumnPurpose";
            this.TableCellColumnPurpose.StylePriority.UseTextAlignment = false;
            this.TableCellColumnPurpose.Text = "TableCellPurpose";
            this.TableCellColumnPurpose.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellColumnPurpose.Weight = 0.6722079254991238D;
            // 
            // TableCellColumnCategory
            // 
            this.TableCellColumnCategory.Dpi = 96F;
            this.TableCellColumnCategory.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColCategory]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportCategoryColumnIsVisible, true, false)")});
            this.TableCellColumnCategory.Name = "TableCellColumnCategory";
            this.TableCellColumnCategory.StylePriority.UseTextAlignment = false;
            this.TableCellColumnCategory.Text = "TableCellCategory";
            this.TableCellColumnCategory.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellColumnCategory.Weight = 0.7132810351015244D;
            // 
            // TableCellColumnNotice
            // 
            this.TableCellColumnNotice.CanShrink = true;
            this.TableCellColumnNotice.Dpi = 96F;
            this.TableCellColumnNotice.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([IsOffsetBooking] = True, True, ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ColNotice]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif(?BookingReportNoticeColumnIsVisible, true, false)")});
            this.TableCellColumnNotice.Name = "TableCellColumnNotice";
            this.TableCellColumnNotice.StylePriority.UseTextAlignment = false;
            this.TableCellColumnNotice.Text = "TableCellNotice";
            this.TableCellColumnNotice.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.TableCellColumnNotice.TextTrimming = System.Drawing.StringTrimming.Word;
            this.TableCellColumnNotice.Weight = 0.45182163684197074D;
            // 
            // GroupFooterMonthSummary
            // 
            this.GroupFooterMonthSummary.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.SummaryLabel});
            this.GroupFooterMonthSummary.Dpi = 96F;
            this.GroupFooterMonthSummary.HeightF = 47F;
            this.GroupFooterMonthSummary.Level = 1;
            this.GroupFooterMonthSummary.Name = "GroupFooterMonthSummary";
            // 
            // SummaryLabel
            // 
            this.SummaryLabel.BackColor = System.Drawing.Color.White;
            this.SummaryLabel.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.SummaryLabel.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.SummaryLabel.Dpi = 96F;
            this.SummaryLabel.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "sumSum([Amount])")});
            this.SummaryLabel.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.SummaryLabel.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.SummaryLabel.Name = "SummaryLabel";
            this.SummaryLabel.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            this.SummaryLabel.SizeF = new System.Drawing.SizeF(697F, 22.08F);
            this.SummaryLabel.StylePriority.UseBackColor = false;
            this.SummaryLabel.StylePriority.UseBorderColor = false;
            this.SummaryLabel.StylePriority.UseBorders = false;
            this.SummaryLabel.StylePriority.UseFont = false;
            this.SummaryLabel.StylePriority.UseTextAlignment = false;
            xrSummary1.IgnoreNullValues = true;
            xrSummary1.Running = DevExpress.XtraReports.UI.SummaryRunning.Group;
            this.SummaryLabel.Summary = xrSummary1;
            this.SummaryLabel.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight;
            this.SummaryLabel.TextFormatString = "{0:C2}";
            this.SummaryLabel.SummaryCalculated += new DevExpress.XtraReports.UI.TextFormatEventHandler(this.SummaryLabel_SummaryCalculated);
            this.SummaryLabel.PrintOnPage += new DevExpress.XtraReports.UI.PrintOnPageEventHandler(this.SummaryLabel_PrintOnPage);
            // 
            // GroupHeaderKind
            // 
            this.GroupHeaderKind.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.XrLabel1,
            this.GroupMonthKind_KindLabel});
            this.GroupHeaderKind.Dpi = 96F;
            this.GroupHeaderKind.GroupFields.AddRange(new DevExpress.XtraReports.UI.GroupField[] {
            new DevExpress.XtraReports.UI.GroupField("CalculatedFieldMonthYear", DevExpress.XtraReports.UI.XRColumnSortOrder.Ascending),
            new DevExpress.XtraReports.UI.GroupField("Kind", DevExpress.XtraReports.UI.XRColumnSortOrder.Descending)});
            this.GroupHeaderKind.GroupUnion = DevExpress.XtraReports.UI.GroupUnion.WithFirstDetail;
            this.GroupHeaderKind.HeightF = 22.08F;
            this.GroupHeaderKind.KeepTogether = true;
            this.GroupHeaderKind.Name = "GroupHeaderKind";
            this.GroupHeaderKind.RepeatEveryPage = true;
            this.GroupHeaderKind.StylePriority.UseFont = false;
            // 
            // XrLabel1
            // 
            this.XrLabel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(235)))), ((int)(((byte)(235)))), ((int)(((byte)(235)))));
            this.XrLabel1.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrLabel1.Borders = DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.XrLabel1.CanGrow = false;
            this.XrLabel1.Dpi = 96F;
            this.XrLabel1.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "sumSum([Amount])")});
            this.XrLabel1.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.XrLabel1.LocationFloat = new DevExpress.Utils.PointFloat(457.9998F, 0F);
            this.XrLabel1.Name = "XrLabel1";
            this.XrLabel1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 5, 0, 0, 96F);
            this.XrLabel1.SizeF = new System.Drawing.SizeF(239.0001F, 22.08F);
            this.XrLabel1.StylePriority.UseBackColor = false;
            this.XrLabel1.StylePriority.UseBorderColor = false;
            this.XrLabel1.StylePriority.UseBorders = false;
            this.XrLabel1.StylePriority.UseFont = false;
            this.XrLabel1.StylePriority.UsePadding = false;
            this.XrLabel1.StylePriority.UseTextAlignment = false;
            xrSummary2.IgnoreNullValues = true;
            xrSummary2.Running = DevExpress.XtraReports.UI.SummaryRunning.Group;
            this.XrLabel1.Summary = xrSummary2;
            this.XrLabel1.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight;
            this.XrLabel1.TextFormatString = "{0:c2}";
            // 
            // GroupMonthKind_KindLabel
            // 
            this.GroupMonthKind_KindLabel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(235)))), ((int)(((byte)(235)))), ((int)(((byte)(235)))));
            this.GroupMonthKind_KindLabel.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.GroupMonthKind_KindLabel.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.GroupMonthKind_KindLabel.CanGrow = false;
            this.GroupMonthKind_KindLabel.Dpi = 96F;
            this.GroupMonthKind_KindLabel.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[KindGroupName]")});
            this.GroupMonthKind_KindLabel.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.GroupMonthKind_KindLabel.LocationFloat = new DevExpress.Utils.PointFloat(4.577637E-05F, 0F);
            this.GroupMonthKind_KindLabel.Name = "GroupMonthKind_KindLabel";
            this.GroupMonthKind_KindLabel.Padding = new DevExpress.XtraPrinting.PaddingInfo(15, 2, 0, 0, 96F);
            this.GroupMonthKind_KindLabel.SizeF = new System.Drawing.SizeF(457.9998F, 22.08F);
            this.GroupMonthKind_KindLabel.StylePriority.UseBackColor = false;
            this.GroupMonthKind_KindLabel.StylePriority.UseBorderColor = false;
            this.GroupMonthKind_KindLabel.StylePriority.UseBorders = false;
            this.GroupMonthKind_KindLabel.StylePriority.UseFont = false;
            this.GroupMonthKind_KindLabel.StylePriority.UsePadding = false;
            this.GroupMonthKind_KindLabel.StylePriority.UseTextAlignment = false;
            this.GroupMonthKind_KindLabel.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft;
            // 
            // ReportHeader
            // 
            this.ReportHeader.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.ReportTitleLabel});
            this.ReportHeader.Dpi = 96F;
            this.ReportHeader.HeightF = 82F;
            this.ReportHeader.Name = "ReportHeader";
            // 
            // ReportTitleLabel
            // 
            this.ReportTitleLabel.Dpi = 96F;
            this.ReportTitleLabel.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Captions.ReportTitle]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Bookmark", "[Bookmarks.ReportTitleBookmark]")});
            this.ReportTitleLabel.Font = new System.Drawing.Font("Segoe UI", 15F, System.Drawing.FontStyle.Bold);
            this.ReportTitleLabel.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.ReportTitleLabel.Name = "ReportTitleLabel";
            this.ReportTitleLabel.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            this.ReportTitleLabel.SizeF = new System.Drawing.SizeF(696.9999F, 67F);
            this.ReportTitleLabel.StylePriority.UseFont = false;
            this.ReportTitleLabel.StylePriority.UseTextAlignment = false;
            this.ReportTitleLabel.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // PageFooter
            // 
            this.PageFooter.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.XrPageInfo1,
            this.XrPageInfo2});
            this.PageFooter.Dpi = 96F;
            this.PageFooter.HeightF = 36F;
            this.PageFooter.Name = "PageFooter";
            // 
            // XrPageInfo1
            // 
            this.XrPageInfo1.Dpi = 96F;
            this.XrPageInfo1.LocationFloat = new DevExpress.Utils.PointFloat(9.600009F, 9.599976F);
            this.XrPageInfo1.Name = "XrPageInfo1";
            this.XrPageInfo1.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            this.XrPageInfo1.PageInfo = DevExpress.XtraPrinting.PageInfo.DateTime;
            this.XrPageInfo1.SizeF = new System.Drawing.SizeF(300.48F, 22.08F);
            this.XrPageInfo1.StyleName = "PageInfo";
            // 
            // XrPageInfo2
            // 
            this.XrPageInfo2.Dpi = 96F;
            this.XrPageInfo2.LocationFloat = new DevExpress.Utils.PointFloat(408.96F, 9.599976F);
            this.XrPageInfo2.Name = "XrPageInfo2";
            this.XrPageInfo2.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            this.XrPageInfo2.SizeF = new System.Drawing.SizeF(288.04F, 22.08F);
            this.XrPageInfo2.StyleName = "PageInfo";
            this.XrPageInfo2.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopRight;
            this.XrPageInfo2.TextFormatString = "Page {0} of {1}";
            // 
            // SplitEntries_DetailReport
            // 
            this.SplitEntries_DetailReport.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.Detail1,
            this.SplitEntries_Collection});
            this.SplitEntries_DetailReport.DataMember = "Booking.Booking_SplitEntries";
            this.SplitEntries_DetailReport.Dpi = 96F;
            this.SplitEntries_DetailReport.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Visible", "Iif([Booking_SplitEntries.SplitEntries_SplitEntry][].Count() <= 0, False, ?)")});
            this.SplitEntries_DetailReport.Level = 0;
            this.SplitEntries_DetailReport.Name = "SplitEntries_DetailReport";
            // 
            // Detail1
            // 
            this.Detail1.BorderWidth = 0F;
            this.Detail1.Dpi = 96F;
            this.Detail1.HeightF = 0F;
            this.Detail1.Name = "Detail1";
            this.Detail1.StylePriority.UseBorders = false;
            this.Detail1.StylePriority.UseBorderWidth = false;
            this.Detail1.StylePriority.UsePadding = false;
            // 
            // SplitEntries_Collection
            // 
            this.SplitEntries_Collection.BorderWidth = 0F;
            this.SplitEntries_Collection.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.SplitEntries_DetailTableBand});
            this.SplitEntries_Collection.DataMember = "Booking.Booking_SplitEntries.SplitEntries_SplitEntry";
            this.SplitEntries_Collection.Dpi = 96F;
            this.SplitEntries_Collection.Level = 0;
            this.SplitEntries_Collection.Name = "SplitEntries_Collection";
            // 
            // SplitEntries_DetailTableBand
            // 
            this.SplitEntries_DetailTableBand.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.SplitEntriesTable});
            this.SplitEntries_DetailTableBand.Dpi = 96F;
            this.SplitEntries_DetailTableBand.HeightF = 24F;
            this.SplitEntries_DetailTableBand.Name = "SplitEntries_DetailTableBand";
            this.SplitEntries_DetailTableBand.StylePriority.UsePadding = false;
            // 
            // SplitEntriesTable
            // 
            this.SplitEntriesTable.BorderColor = System.Drawing.Color.Gainsboro;
            this.SplitEntriesTable.BorderWidth = 1F;
            this.SplitEntriesTable.Dpi = 96F;
            this.SplitEntriesTable.EvenStyleName = "XrControlStyle2";
            this.SplitEntriesTable.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.SplitEntriesTable.LocationFloat = new DevExpress.Utils.PointFloat(4.760742E-05F, 0F);
            this.SplitEntriesTable.Name = "SplitEntriesTable";
            this.SplitEntriesTable.OddStyleName = "XrControlStyle1";
            this.SplitEntriesTable.Rows.AddRange(new DevExpress.XtraReports.UI.XRTableRow[] {
            this.SplitEntryRow});
            this.SplitEntriesTable.SizeF = new System.Drawing.SizeF(697F, 24F);
            this.SplitEntriesTable.StyleName = "XrControlStyle3";
            this.SplitEntriesTable.StylePriority.UseBorderColor = false;
            this.SplitEntriesTable.StylePriority.UseBorderWidth = false;
            this.SplitEntriesTable.StylePriority.UseFont = false;
            this.SplitEntriesTable.StylePriority.UseTextAlignment = false;
            this.SplitEntriesTable.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // SplitEntryRow
            // 
            this.SplitEntryRow.Cells.AddRange(new DevExpress.XtraReports.UI.XRTableCell[] {
            this.SplitEntryTableCellAmount,
            this.SplitEntryTableCellPurpose,
            this.SplitEntryTableCellCategory,
            this.SplitEntryTableCellNotice});
            this.SplitEntryRow.Dpi = 96F;
            this.SplitEntryRow.Name = "SplitEntryRow";
            this.SplitEntryRow.Weight = 11.5D;
            // 
            // SplitEntryTableCellAmount
            // 
            this.SplitEntryTableCellAmount.Dpi = 96F;
            this.SplitEntryTableCellAmount.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Amount]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([Booking.IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([Booking.IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([Booking.IsOffsetBooking] = True, True, ?)")});
            this.SplitEntryTableCellAmount.Name = "SplitEntryTableCellAmount";
            this.SplitEntryTableCellAmount.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 5, 0, 0, 96F);
            this.SplitEntryTableCellAmount.StylePriority.UsePadding = false;
            this.SplitEntryTableCellAmount.StylePriority.UseTextAlignment = false;
            this.SplitEntryTableCellAmount.Text = "0";
            this.SplitEntryTableCellAmount.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight;
            this.SplitEntryTableCellAmount.TextFormatString = "{0:c2}";
            this.SplitEntryTableCellAmount.Weight = 0.20428380028826598D;
            this.SplitEntryTableCellAmount.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // SplitEntryTableCellPurpose
            // 
            this.SplitEntryTableCellPurpose.Dpi = 96F;
            this.SplitEntryTableCellPurpose.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Purpose]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([Booking.IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([Booking.IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([Booking.IsOffsetBooking] = True, True, ?)")});
            this.SplitEntryTableCellPurpose.Name = "SplitEntryTableCellPurpose";
            this.SplitEntryTableCellPurpose.Text = "SplitEntryTableCellPurpose";
            this.SplitEntryTableCellPurpose.Weight = 0.20428380028826598D;
            this.SplitEntryTableCellPurpose.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // SplitEntryTableCellCategory
            // 
            this.SplitEntryTableCellCategory.Dpi = 96F;
            this.SplitEntryTableCellCategory.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Category]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([Booking.IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Name", "Iif([Booking.IsOffsetBooking] = True, \'Segoe UI\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([Booking.IsOffsetBooking] = True, True, ?)")});
            this.SplitEntryTableCellCategory.Name = "SplitEntryTableCellCategory";
            this.SplitEntryTableCellCategory.Text = "SplitEntryTableCellCategory";
            this.SplitEntryTableCellCategory.Weight = 0.2448345636586625D;
            this.SplitEntryTableCellCategory.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // SplitEntryTableCellNotice
            // 
            this.SplitEntryTableCellNotice.Dpi = 96F;
            this.SplitEntryTableCellNotice.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Notice]"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "ForeColor", "Iif([Booking.IsOffsetBooking] = True, \'Black\', ?)"),
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Font.Italic", "Iif([Booking.IsOffsetBooking] = True, True, ?)")});
            this.SplitEntryTableCellNotice.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.SplitEntryTableCellNotice.Name = "SplitEntryTableCellNotice";
            this.SplitEntryTableCellNotice.StylePriority.UseFont = false;
            this.SplitEntryTableCellNotice.Text = "SplitEntryTableCellNotice";
            this.SplitEntryTableCellNotice.TextTrimming = System.Drawing.StringTrimming.Word;
            this.SplitEntryTableCellNotice.Weight = 0.4575985319400713D;
            this.SplitEntryTableCellNotice.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.XrLabel_BeforePrint);
            // 
            // GroupHeaderMonth
            // 
            this.GroupHeaderMonth.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {
            this.GroupHeaderMonth_MonthLabel});
            this.GroupHeaderMonth.Dpi = 96F;
            this.GroupHeaderMonth.GroupFields.AddRange(new DevExpress.XtraReports.UI.GroupField[] {
            new DevExpress.XtraReports.UI.GroupField("CalculatedFieldMonthYear", DevExpress.XtraReports.UI.XRColumnSortOrder.Ascending)});
            this.GroupHeaderMonth.GroupUnion = DevExpress.XtraReports.UI.GroupUnion.WithFirstDetail;
            this.GroupHeaderMonth.HeightF = 22.08F;
            this.GroupHeaderMonth.KeepTogether = true;
            this.GroupHeaderMonth.Level = 1;
            this.GroupHeaderMonth.Name = "GroupHeaderMonth";
            this.GroupHeaderMonth.RepeatEveryPage = true;
            this.GroupHeaderMonth.StylePriority.UseFont = false;
            // 
            // GroupHeaderMonth_MonthLabel
            // 
            this.GroupHeaderMonth_MonthLabel.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.GroupHeaderMonth_MonthLabel.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.GroupHeaderMonth_MonthLabel.CanShrink = true;
            this.GroupHeaderMonth_MonthLabel.Dpi = 96F;
            this.GroupHeaderMonth_MonthLabel.ExpressionBindings.AddRange(new DevExpress.XtraReports.UI.ExpressionBinding[] {
            new DevExpress.XtraReports.UI.ExpressionBinding("BeforePrint", "Text", "[Date]")});
            this.GroupHeaderMonth_MonthLabel.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.GroupHeaderMonth_MonthLabel.LocationFloat = new DevExpress.Utils.PointFloat(0F, 0F);
            this.GroupHeaderMonth_MonthLabel.Name = "GroupHeaderMonth_MonthLabel";
            this.GroupHeaderMonth_MonthLabel.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            this.GroupHeaderMonth_MonthLabel.SizeF = new System.Drawing.SizeF(696.9999F, 22.08F);
            this.GroupHeaderMonth_MonthLabel.StylePriority.UseBorderColor = false;
            this.GroupHeaderMonth_MonthLabel.StylePriority.UseBorders = false;
            this.GroupHeaderMonth_MonthLabel.StylePriority.UseFont = false;
            this.GroupHeaderMonth_MonthLabel.StylePriority.UseTextAlignment = false;
            this.GroupHeaderMonth_MonthLabel.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            this.GroupHeaderMonth_MonthLabel.TextFormatString = "{0:MMMM yyyy}";
            // 
            // Title
            // 
            this.Title.BackColor = System.Drawing.Color.Transparent;
            this.Title.BorderColor = System.Drawing.Color.Black;
            this.Title.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.Title.BorderWidth = 1F;
            this.Title.Font = new System.Drawing.Font("Segoe UI", 20.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Title.ForeColor = System.Drawing.Color.Maroon;
            this.Title.Name = "Title";
            // 
            // FieldCaption
            // 
            this.FieldCaption.BackColor = System.Drawing.Color.Transparent;
            this.FieldCaption.BorderColor = System.Drawing.Color.Black;
            this.FieldCaption.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.FieldCaption.BorderWidth = 1F;
            this.FieldCaption.Font = new System.Drawing.Font("Arial", 10F, System.Drawing.FontStyle.Bold);
            this.FieldCaption.ForeColor = System.Drawing.Color.Maroon;
            this.FieldCaption.Name = "FieldCaption";
            // 
            // PageInfo
            // 
            this.PageInfo.BackColor = System.Drawing.Color.Transparent;
            this.PageInfo.BorderColor = System.Drawing.Color.Black;
            this.PageInfo.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.PageInfo.BorderWidth = 1F;
            this.PageInfo.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.PageInfo.ForeColor = System.Drawing.Color.Black;
            this.PageInfo.Name = "PageInfo";
            // 
            // DataField
            // 
            this.DataField.BackColor = System.Drawing.Color.Transparent;
            this.DataField.BorderColor = System.Drawing.Color.Black;
            this.DataField.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.DataField.BorderWidth = 1F;
            this.DataField.Font = new System.Drawing.Font("Times New Roman", 10F);
            this.DataField.ForeColor = System.Drawing.Color.Black;
            this.DataField.Name = "DataField";
            this.DataField.Padding = new DevExpress.XtraPrinting.PaddingInfo(2, 2, 0, 0, 96F);
            // 
            // XrControlStyle1
            // 
            this.XrControlStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(239)))), ((int)(((byte)(243)))), ((int)(((byte)(250)))));
            this.XrControlStyle1.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrControlStyle1.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.XrControlStyle1.Name = "XrControlStyle1";
            this.XrControlStyle1.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // XrControlStyle2
            // 
            this.XrControlStyle2.BackColor = System.Drawing.Color.White;
            this.XrControlStyle2.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrControlStyle2.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.XrControlStyle2.Name = "XrControlStyle2";
            this.XrControlStyle2.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // XrControlStyle3
            // 
            this.XrControlStyle3.Borders = DevExpress.XtraPrinting.BorderSide.None;
            this.XrControlStyle3.Name = "XrControlStyle3";
            this.XrControlStyle3.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // XrControlStyleSplit1
            // 
            this.XrControlStyleSplit1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(239)))), ((int)(((byte)(243)))), ((int)(((byte)(250)))));
            this.XrControlStyleSplit1.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrControlStyleSplit1.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right | DevExpress.XtraPrinting.BorderSide.Bottom;
            this.XrControlStyleSplit1.Name = "XrControlStyleSplit1";
            this.XrControlStyleSplit1.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // XrControlStyleSplit2
            // 
            this.XrControlStyleSplit2.BackColor = System.Drawing.Color.White;
            this.XrControlStyleSplit2.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrControlStyleSplit2.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Right;
            this.XrControlStyleSplit2.Name = "XrControlStyleSplit2";
            this.XrControlStyleSplit2.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // XrControlStyleSplit3
            // 
            this.XrControlStyleSplit3.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.XrControlStyleSplit3.Name = "XrControlStyleSplit3";
            this.XrControlStyleSplit3.Padding = new DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 96F);
            // 
            // CalculatedFieldMonthYear
            // 
            this.CalculatedFieldMonthYear.DataMember = "Booking";
            this.CalculatedFieldMonthYear.Expression = "GetYear([Date]) * 100 + GetMonth([Date])";
            this.CalculatedFieldMonthYear.Name = "CalculatedFieldMonthYear";
            // 
            // BookingReportDateColumnIsVisible
            // 
            this.BookingReportDateColumnIsVisible.Description = "Legt die Sichtbarkeit der Spalte in der Buchungsaufstellung fest.";
            this.BookingReportDateColumnIsVisible.Name = "BookingReportDateColumnIsVisible";
            this.BookingReportDateColumnIsVisible.Type = typeof(bool);
            this.BookingReportDateColumnIsVisible.ValueInfo = "True";
            this.BookingReportDateColumnIsVisible.Visible = false;
            // 
            // BookingReportAmountColumnIsVisible
            // 
            this.BookingReportAmountColumnIsVisible.Description = "Legt die Sichtbarkeit der Spalte in der Buchungsaufstellung fest.";
            this.BookingReportAmountColumnIsVisible.Name = "BookingReportAmountColumnIsVisible";
            this.BookingReportAmountColumnIsVisible.Type = typeof(bool);
            this.BookingReportAmountColumnIsVisible.ValueInfo = "True";
            this.BookingReportAmountColumnIsVisible.Visible = false;
            // 
            // BookingReportBankAccountColumnIsVisible
            // 
            this.BookingReportBankAccountColumnIsVisible.Description = "Legt die Sichtbarkeit der Spalte in der Buchungsaufstellung fest.";
            this.BookingReportBankAccountColumnIsVisible.Name = "BookingReportBankAccountColumnIsVisible";
            this.BookingReportBankAccountColumnIsVisible.Type = typeof(bool);
            this.BookingReportBankAccountColumnIsVisible.ValueInfo = "True";
            this.BookingReportBankAccountColumnIsVisible.Visible = false;
            // 
            // BookingReportPurposeColumnIsVisible
            // 
            this.BookingReportPurposeColumnIsVisible.Description = "Legt die Sichtbarkeit der Spalte in der Buchungsaufstellung fest.";
            this.BookingReportPurposeColumnIsVisible.Name = "BookingReportPurposeColumnIsVisible";
            this.BookingReportPurposeColumnIsVisible.Type = typeof(bool);
            this.BookingReportPurposeColumnIsVisible.ValueInfo = "True";
            this.BookingReportPurposeColumnIsVisible.Visible = false;
            // 
            // BookingReportCategoryColumnIsVisible
            // 
            this.BookingReportCategoryColumnIsVisible.Description = "Parameter1";
            this.BookingReportCategoryColumnIsVisible.Name = "BookingReportCategoryColumnIsVisible";
            this.BookingReportCategoryColumnIsVisible.Type = typeof(bool);
            this.BookingReportCategoryColumnIsVisible.ValueInfo = "True";
            this.BookingReportCategoryColumnIsVisible.Visible = false;
            // 
            // BookingReportNoticeColumnIsVisible
            // 
            this.BookingReportNoticeColumnIsVisible.Description = "Legt die Sichtbarkeit der Spalte in der Buchungsaufstellung fest.";
            this.BookingReportNoticeColumnIsVisible.Name = "BookingReportNoticeColumnIsVisible";
            this.BookingReportNoticeColumnIsVisible.Type = typeof(bool);
            this.BookingReportNoticeColumnIsVisible.ValueInfo = "True";
            this.BookingReportNoticeColumnIsVisible.Visible = false;
            // 
            // XrColumnControlStyle4
            // 
            this.XrColumnControlStyle4.BackColor = System.Drawing.Color.White;
            this.XrColumnControlStyle4.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(199)))), ((int)(((byte)(209)))), ((int)(((byte)(228)))));
            this.XrColumnControlStyle4.BorderDashStyle = DevExpress.XtraPrinting.BorderDashStyle.Solid;
            this.XrColumnControlStyle4.Borders = DevExpress.XtraPrinting.BorderSide.Left | DevExpress.XtraPrinting.BorderSide.Top | DevExpress.XtraPrinting.BorderSide.Right;
            this.XrColumnControlStyle4.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.XrColumnControlStyle4.Name = "XrColumnControlStyle4";
            this.XrColumnControlStyle4.Padding = new DevExpress.XtraPrinting.PaddingInfo(5, 5, 5, 5, 96F);
            this.XrColumnControlStyle4.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter;
            // 
            // BookingReport
            // 
            this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {
            this.BookingDetails,
            this.TopMargin,
            this.BottomMargin,
            this.PageHeader,
            this.GroupFooterMonthSummary,
            this.GroupHeaderKind,
            this.ReportHeader,
            this.PageFooter,
            this.SplitEntries_DetailReport,
            this.GroupHeaderMonth});
            this.CalculatedFields.AddRange(new DevExpress.XtraReports.UI.CalculatedField[] {
            this.CalculatedFieldMonthYear});
            this.DataMember = "Booking";
            this.DataSourceSchema = resources.GetString("$this.DataSourceSchema");
            this.Dpi = 96F;
            this.Margins = new System.Drawing.Printing.Margins(49, 48, 47, 29);
            this.PageHeight = 1123;
            this.PageWidth = 794;
            this.PaperKind = System.Drawing.Printing.PaperKind.A4;
            this.Parameters.AddRange(new DevExpress.XtraReports.Parameters.Parameter[] {
            this.BookingReportDateColumnIsVisible,
            this.BookingReportAmountColumnIsVisible,
            this.BookingReportBankAccountColumnIsVisible,
            this.BookingReportPurposeColumnIsVisible,
            this.BookingReportCategoryColumnIsVisible,
            this.BookingReportNoticeColumnIsVisible});
            this.ReportUnit = DevExpress.XtraReports.UI.ReportUnit.Pixels;
            this.ScriptLanguage = DevExpress.XtraReports.ScriptLanguage.VisualBasic;
            this.SnapGridSize = 12.5F;
            this.StyleSheet.AddRange(new DevExpress.XtraReports.UI.XRControlStyle[] {
            this.Title,
            this.FieldCaption,
            this.PageInfo,
            this.DataField,
            this.XrControlStyle1,
            this.XrControlStyle2,
            this.XrControlStyle3,
            this.XrControlStyleSplit1,
            this.XrControlStyleSplit2,
            this.XrControlStyleSplit3,
            this.XrColumnControlStyle4});
            this.Version = "20.2";
            this.BeforePrint += new System.Drawing.Printing.PrintEventHandler(this.BookingReport_BeforePrint);
            ((System.ComponentModel.ISupportInitialize)(this.DetailTable)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.ColumnTable)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.SplitEntriesTable)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();

        }

        #endregion
    }
}
