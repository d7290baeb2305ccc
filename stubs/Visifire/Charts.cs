// Stand-in for the Visifire chart library (Visifire.Charts), which is not served here.
// Plain WPF: the chart holds its series, axes, titles and settings; it draws nothing.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Visifire.Commons;

namespace Visifire.Charts
{
    /// <summary>
    /// Keeps chart settings in plain properties and collections so that code written against the
    /// chart library compiles and holds its state. A series added to the chart's own Series
    /// collection gets that chart as its Chart, and a point added to a series' DataPoints gets that
    /// series, so a point reaches its chart through its series. A series built alone, or put into a
    /// DataSeriesCollection made with the public constructor, keeps a null Chart. This stub has
    /// only four render kinds, one axis type and three interval types, fewer than the library
    /// defines.
    /// </summary>
    public enum RenderAs { Column, Line, StackedColumn, Pie }

    public enum AxisTypes { Primary }

    public enum IntervalTypes { Number, Months, Years }

    public class Chart : Control
    {
        public Chart()
        {
            Series = new DataSeriesCollection(this);
        }

        public DataSeriesCollection Series { get; }
        public ObservableCollection<Title> Titles { get; } = new ObservableCollection<Title>();
        public ObservableCollection<Axis> AxesX { get; } = new ObservableCollection<Axis>();
        public ObservableCollection<Axis> AxesY { get; } = new ObservableCollection<Axis>();
        public ObservableCollection<TrendLine> TrendLines { get; } = new ObservableCollection<TrendLine>();
        public ObservableCollection<ToolTip> ToolTips { get; } = new ObservableCollection<ToolTip>();
        public ColorSets ColorSets { get; set; }
        public string ColorSet { get; set; }
        public string Theme { get; set; }
        public bool AnimationEnabled { get; set; }
        public bool AnimatedUpdate { get; set; }
        public bool SmartLabelEnabled { get; set; }
        public bool ShadowEnabled { get; set; }
        public bool View3D { get; set; }
        public bool ZoomingEnabled { get; set; }
        public bool ToolBarEnabled { get; set; }
        public bool IndicatorEnabled { get; set; }
        public bool ToolTipEnabled { get; set; }
        public bool Bevel { get; set; }
        public bool Watermark { get; set; }
        public string WatermarkHref { get; set; }
        public string WatermarkText { get; set; }
        public CornerRadius CornerRadius { get; set; }
    }

    public class DataSeriesCollection : ObservableCollection<DataSeries>
    {
        private readonly Chart Owner;

        public DataSeriesCollection() { }

        internal DataSeriesCollection(Chart owner) { Owner = owner; }

        protected override void InsertItem(int index, DataSeries item)
        {
            if (Owner != null) item.Chart = Owner;
            base.InsertItem(index, item);
        }
    }

    public class DataSeries : VisifireElement
    {
        public static readonly DependencyProperty LabelFontSizeProperty =
            DependencyProperty.Register(nameof(LabelFontSize), typeof(double), typeof(DataSeries), new PropertyMetadata(10d));

        public static readonly DependencyProperty LabelEnabledProperty =
            DependencyProperty.Register(nameof(LabelEnabled), typeof(bool), typeof(DataSeries), new PropertyMetadata(false));

        public static readonly DependencyProperty ShowInLegendProperty =
            DependencyProperty.Register(nameof(ShowInLegend), typeof(bool), typeof(DataSeries), new PropertyMetadata(true));

        public DataSeries()
        {
            DataPoints = new DataPointCollection(this);
        }

        public double LabelFontSize { get => (double)GetValue(LabelFontSizeProperty); set => SetValue(LabelFontSizeProperty, value); }
        public bool LabelEnabled { get => (bool)GetValue(LabelEnabledProperty); set => SetValue(LabelEnabledProperty, value); }
        public bool ShowInLegend { get => (bool)GetValue(ShowInLegendProperty); set => SetValue(ShowInLegendProperty, value); }

        /// <summary>The chart whose Series holds this series.</summary>
        public Chart Chart { get; internal set; }
        public DataPointCollection DataPoints { get; }
        public ObservableCollection<DataMapping> DataMappings { get; } = new ObservableCollection<DataMapping>();
        public IEnumerable DataSource { get; set; }
        public RenderAs RenderAs { get; set; }
        public AxisTypes AxisYType { get; set; }
        public Brush Color { get; set; }
        public string LegendText { get; set; }
        public string LabelText { get; set; }
        public string ToolTipText { get; set; }
        public string YValueFormatString { get; set; }
        public CornerRadius RadiusX { get; set; }
        public CornerRadius RadiusY { get; set; }
        public bool Bevel { get; set; }
        public bool IncludeDataPointsInLegend { get; set; }
        public bool SelectionEnabled { get; set; }
        public double MarkerScale { get; set; }
    }

    public class DataPointCollection : ObservableCollection<DataPoint>
    {
        private readonly DataSeries Owner;

        internal DataPointCollection(DataSeries owner) { Owner = owner; }

        protected override void InsertItem(int index, DataPoint item)
        {
            item.Series = Owner;
            base.InsertItem(index, item);
        }
    }

    public class DataPoint : VisifireElement
    {
        internal DataSeries Series { get; set; }

        /// <summary>The chart of the series that holds this point.</summary>
        public Chart Chart => Series?.Chart;
        public object XValue { get; set; }
        public double YValue { get; set; }
        public string AxisXLabel { get; set; }
        public string ToolTipText { get; set; }
        public string LegendText { get; set; }
        public Brush Color { get; set; }
        public bool Exploded { get; set; }
    }

    public class DataMapping
    {
        public string MemberName { get; set; }
        public string Path { get; set; }
    }

    public class Axis : VisifireElement
    {
        public string Title { get; set; }
        public AxisTypes AxisType { get; set; }
        public IntervalTypes IntervalType { get; set; }
        public double Interval { get; set; }
        public string ValueFormatString { get; set; }
        public string Prefix { get; set; }
        public string Suffix { get; set; }
        public ChartGridCollection Grids { get; set; } = new ChartGridCollection();
    }

    public class ChartGridCollection : ObservableCollection<ChartGrid> { }

    public class ChartGrid : VisifireElement
    {
        public Brush InterlacedColor { get; set; }
    }

    public class Title : VisifireElement
    {
        public string Text { get; set; }
        public Brush FontColor { get; set; }
    }

    public class TrendLine : VisifireElement
    {
        public static readonly DependencyProperty EnabledProperty =
            DependencyProperty.Register(nameof(Enabled), typeof(bool), typeof(TrendLine), new PropertyMetadata(true));

        public static readonly DependencyProperty LineThicknessProperty =
            DependencyProperty.Register(nameof(LineThickness), typeof(double), typeof(TrendLine), new PropertyMetadata(1d));

        public bool Enabled { get => (bool)GetValue(EnabledProperty); set => SetValue(EnabledProperty, value); }
        public double LineThickness { get => (double)GetValue(LineThicknessProperty); set => SetValue(LineThicknessProperty, value); }
        public double Value { get; set; }
        public Brush LineColor { get; set; }
        public string ToolTipText { get; set; }
    }

    public class ToolTip : VisifireElement
    {
    }

    public class ColorSet
    {
        public string Id { get; set; }
        public Collection<Brush> Brushes { get; } = new Collection<Brush>();
    }

    public class ColorSets : List<ColorSet> { }

    /// <summary>What a drawn part of the chart carries in its Tag: the chart element it stands for.</summary>
    public class ElementData
    {
        public FrameworkElement Element { get; set; }
    }
}
