// Stand-in for DevExpress.XtraReports (report designer object tree; DevExpress reporting is not served here).
// The report classes hold what the designer code sets; no layout engine or renderer stands behind them,
// so CreateDocument produces no pages.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using DevExpress.Utils;
using DevExpress.XtraCharts;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Parameters;

namespace DevExpress.XtraReports
{
    public enum ScriptLanguage { VisualBasic }
}

namespace DevExpress.XtraReports.Parameters
{
    public class Parameter
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public Type Type { get; set; }
        public object Value { get; set; }
        public string ValueInfo { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class ParameterCollection : XtraReports.UI.XRCollection<Parameter>
    {
        public Parameter this[string name] => this.FirstOrDefault(lParameter => lParameter.Name == name);
    }
}

namespace DevExpress.XtraReports.UI
{
    public enum ReportUnit { Pixels }

    public enum XRColumnSortOrder { Ascending, Descending }

    public enum ProcessHiddenCellMode { ResizeCellsProportionally }

    public enum SummaryRunning { Group }

    public enum GroupUnion { WithFirstDetail }

    public delegate void TextFormatEventHandler(object sender, TextFormatEventArgs e);

    public delegate void PrintOnPageEventHandler(object sender, PrintOnPageEventArgs e);

    public class TextFormatEventArgs : EventArgs
    {
        public TextFormatEventArgs(string text, object value) { Text = text; Value = value; }

        public string Text { get; }
        public object Value { get; }
    }

    public class PrintOnPageEventArgs : EventArgs
    {
    }

    public class XRCollection<T> : Collection<T>
    {
        public void AddRange(IEnumerable<T> items)
        {
            foreach (var lItem in items.ToList()) Add(lItem);
        }
    }

    public class StylePriority
    {
        public bool UseBackColor { get; set; } = true;
        public bool UseBorderColor { get; set; } = true;
        public bool UseBorderDashStyle { get; set; } = true;
        public bool UseBorders { get; set; } = true;
        public bool UseBorderWidth { get; set; } = true;
        public bool UseFont { get; set; } = true;
        public bool UseForeColor { get; set; } = true;
        public bool UsePadding { get; set; } = true;
        public bool UseTextAlignment { get; set; } = true;
    }

    public class ExpressionBinding
    {
        public ExpressionBinding(string eventName, string propertyName, string expression)
        {
            EventName = eventName; PropertyName = propertyName; Expression = expression;
        }

        public string EventName { get; }
        public string PropertyName { get; }
        public string Expression { get; }
    }

    public class XRControlStyle
    {
        public string Name { get; set; }
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public BorderDashStyle BorderDashStyle { get; set; }
        public BorderSide Borders { get; set; }
        public float BorderWidth { get; set; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; }
        public PaddingInfo Padding { get; set; }
        public TextAlignment TextAlignment { get; set; }
    }

    public class XRSummary
    {
        public bool IgnoreNullValues { get; set; }
        public SummaryRunning Running { get; set; }
    }

    public class CalculatedField
    {
        public string Name { get; set; }
        public string DataMember { get; set; }
        public string Expression { get; set; }
    }

    public class GroupField
    {
        public GroupField(string fieldName, XRColumnSortOrder sortOrder) { FieldName = fieldName; SortOrder = sortOrder; }

        public string FieldName { get; }
        public XRColumnSortOrder SortOrder { get; }
    }

    /// <summary>A created page of a report document.</summary>
    public class Page
    {
    }

    public class XRControl : Component, ISupportInitialize
    {
        public string Name { get; set; }
        public object Tag { get; set; }
        public string Text { get; set; }
        public float Dpi { get; set; }
        public Font Font { get; set; }
        public PointFloat LocationFloat { get; set; }
        public SizeF SizeF { get; set; }
        public PaddingInfo Padding { get; set; }
        public TextAlignment TextAlignment { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public BorderSide Borders { get; set; }
        public float BorderWidth { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public string StyleName { get; set; }
        public StylePriority StylePriority { get; } = new StylePriority();
        public XRCollection<ExpressionBinding> ExpressionBindings { get; } = new XRCollection<ExpressionBinding>();

        public event PrintEventHandler BeforePrint;

        protected void OnBeforePrint(PrintEventArgs e) => BeforePrint?.Invoke(this, e);

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class XRLabel : XRControl
    {
        public string TextFormatString { get; set; }
        public StringTrimming TextTrimming { get; set; }
        public XRSummary Summary { get; set; }

        public event TextFormatEventHandler SummaryCalculated;
        public event PrintOnPageEventHandler PrintOnPage;
    }

    public class XRTableCell : XRLabel
    {
        public double Weight { get; set; }
    }

    public class XRTableRow : XRControl
    {
        public double Weight { get; set; }
        public XRCollection<XRTableCell> Cells { get; } = new XRCollection<XRTableCell>();
    }

    public class XRTable : XRControl
    {
        public XRCollection<XRTableRow> Rows { get; } = new XRCollection<XRTableRow>();
        public string EvenStyleName { get; set; }
        public string OddStyleName { get; set; }
        public ProcessHiddenCellMode ProcessHiddenCellMode { get; set; }
    }

    public class XRPageInfo : XRControl
    {
        public PageInfo PageInfo { get; set; }
        public string TextFormatString { get; set; }
    }

    public class XRChart : XRControl
    {
        public string AppearanceNameSerializable { get; set; }
        public string PaletteName { get; set; }
        public XYDiagram Diagram { get; set; }
        public Legend Legend { get; } = new Legend();
        public string SeriesDataMember { get; set; }
        public Series[] SeriesSerializable { get; set; }
        public SeriesBase SeriesTemplate { get; } = new SeriesBase();
    }

    public class Band : XRControl
    {
        public float HeightF { get; set; }
        public XRCollection<XRControl> Controls { get; } = new XRCollection<XRControl>();
    }

    public class DetailBand : Band { }

    public class TopMarginBand : Band { }

    public class BottomMarginBand : Band { }

    public class PageHeaderBand : Band { }

    public class PageFooterBand : Band { }

    public class ReportHeaderBand : Band { }

    public class GroupHeaderBand : Band
    {
        public XRCollection<GroupField> GroupFields { get; } = new XRCollection<GroupField>();
        public GroupUnion GroupUnion { get; set; }
        public bool KeepTogether { get; set; }
        public bool RepeatEveryPage { get; set; }
        public int Level { get; set; }
    }

    public class GroupFooterBand : Band
    {
        public int Level { get; set; }
    }

    public class XtraReportBase : Band
    {
        public XRCollection<Band> Bands { get; } = new XRCollection<Band>();
        public string DataMember { get; set; }
        public object DataSource { get; set; }
    }

    public class DetailReportBand : XtraReportBase
    {
        public int Level { get; set; }
    }

    public class XtraReport : XtraReportBase
    {
        public string DisplayName { get; set; }
        public string Version { get; set; }
        public string DataSourceSchema { get; set; }
        public string XmlDataPath { get; set; }
        public ReportUnit ReportUnit { get; set; }
        public ScriptLanguage ScriptLanguage { get; set; }
        public float SnapGridSize { get; set; }
        public Margins Margins { get; set; }
        public int PageHeight { get; set; }
        public int PageWidth { get; set; }
        public PaperKind PaperKind { get; set; }
        public string StyleSheetPath { get; set; }
        public XRCollection<XRControlStyle> StyleSheet { get; } = new XRCollection<XRControlStyle>();
        public XRCollection<CalculatedField> CalculatedFields { get; } = new XRCollection<CalculatedField>();
        public XRCollection<IComponent> ComponentStorage { get; } = new XRCollection<IComponent>();
        public ParameterCollection Parameters { get; } = new ParameterCollection();
        public PrintingSystemBase PrintingSystem { get; } = new PrintingSystemBase();
        public XRCollection<Page> Pages { get; } = new XRCollection<Page>();

        /// <summary>Loads the XML file named by XmlDataPath into a DataSet and makes it the DataSource.</summary>
        public void FillDataSource()
        {
            if (string.IsNullOrEmpty(XmlDataPath)) return;

            var lDataSet = new DataSet();
            lDataSet.ReadXml(XmlDataPath);
            DataSource = lDataSet;
        }

        /// <summary>Starts the document: raises BeforePrint. There is no layout engine, so no pages are added.</summary>
        public void CreateDocument()
        {
            OnBeforePrint(new PrintEventArgs());
        }

        /// <summary>The value of a column in the row being printed; outside a print pass there is none.</summary>
        public object GetCurrentColumnValue(string columnName)
        {
            return null;
        }
    }
}
