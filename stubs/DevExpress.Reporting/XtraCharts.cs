// Stand-in for DevExpress.XtraCharts (report chart description; DevExpress reporting is not served here).
using System.ComponentModel;
using DevExpress.Utils;

namespace DevExpress.XtraCharts
{
    public enum ScaleType { Qualitative, DateTime }

    public enum BarSeriesLabelPosition { Center }

    public enum ResolveOverlappingMode { Default }

    public enum LegendDirection { LeftToRight }

    public enum LegendAlignmentHorizontal { Left }

    public enum LegendAlignmentVertical { BottomOutside }

    public class XYDiagram : ISupportInitialize
    {
        public XYDiagramDefaultPane DefaultPane { get; } = new XYDiagramDefaultPane();
        public AxisX AxisX { get; } = new AxisX();
        public AxisY AxisY { get; } = new AxisY();
        public int LabelsResolveOverlappingMinIndent { get; set; }
        public bool Rotated { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class XYDiagramDefaultPane
    {
        public DefaultBoolean EnableAxisXScrolling { get; set; }
        public DefaultBoolean EnableAxisXZooming { get; set; }
        public DefaultBoolean EnableAxisYScrolling { get; set; }
        public DefaultBoolean EnableAxisYZooming { get; set; }
    }

    public class AxisY
    {
        public string VisibleInPanesSerializable { get; set; }
    }

    public class AxisX : AxisY
    {
        public DefaultBoolean Visibility { get; set; }
    }

    public class Legend
    {
        public string Name { get; set; }
        public DefaultBoolean Visibility { get; set; }
        public LegendAlignmentHorizontal AlignmentHorizontal { get; set; }
        public LegendAlignmentVertical AlignmentVertical { get; set; }
        public LegendDirection Direction { get; set; }
        public bool EquallySpacedItems { get; set; }
    }

    public class SideBySideBarSeriesLabel : ISupportInitialize
    {
        public DefaultBoolean LineVisibility { get; set; }
        public BarSeriesLabelPosition Position { get; set; }
        public ResolveOverlappingMode ResolveOverlappingMode { get; set; }
        public string TextPattern { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>How a series is drawn; without one the bars stand side by side.</summary>
    public abstract class SeriesViewBase
    {
    }

    public class LineSeriesView : SeriesViewBase
    {
    }

    public class StackedBarSeriesView : SeriesViewBase
    {
    }

    public class SeriesBase
    {
        public SeriesViewBase View { get; set; }
        public string ArgumentDataMember { get; set; }
        public ScaleType ArgumentScaleType { get; set; }
        public SideBySideBarSeriesLabel Label { get; set; }
        public DefaultBoolean LabelsVisibility { get; set; }
        public string SeriesDataMember { get; set; }
        public string ValueDataMembersSerializable { get; set; }
    }

    public class Series : SeriesBase
    {
    }
}
