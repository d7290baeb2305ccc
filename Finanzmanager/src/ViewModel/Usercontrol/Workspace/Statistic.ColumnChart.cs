/*
 * Builds a Visifire column chart from the statistic's grouped chart values and publishes it
 * through the Chart property. The call is first moved onto the WPF UI thread. The chart's look, Y
 * axis and an X axis matching the selected value interval are set up. Then one data series is made
 * per key of the filtered value dictionary, and the selected Y-axis value group and value type
 * decide which ChartValue fields feed it, its colour, legend text and click handling. Any
 * exception leaves the previous chart in place, shows a localized warning and goes to the global
 * exception handler.
 */
using System;
using System.Windows;
using Microsoft.Practices.Unity;
using System.Linq;
using Finanzmanager.ViewModel;
using Finanzmanager.ViewModel.Control;
using System.Collections.Generic;
using Finanzmanager.Classes.Functions;
using DevExpress.Xpf.Core;
using System.Data;
using System.IO;
using System.Windows.Data;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using Visifire.Charts;
using Converter = Finanzmanager.Classes.Functions.Converter;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public partial class Statistic : WorkspaceBase
    {
        #region "Methoden"
        /// <summary>
        /// AsStackedColumn stacks the first series only when the value group is VG_CATEGORIES, but
        /// the second series added further down for the "Revenue/Expenditure" value type uses it
        /// for every group that reaches that block.
        /// </summary>
        private void CreateColumnChart(Boolean AsStackedColumn)
        {
            // Chart, bindings and brushes are WPF objects with thread affinity, so a call from a
            // worker thread is queued to the UI dispatcher with the same argument. The method then
            // returns before the chart exists, and callers cannot rely on Chart being updated when
            // it returns.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.BeginInvoke((Action)delegate ()
                {
                    CreateColumnChart(AsStackedColumn);
                });
                return;
            }
            try
            {                
                #region "Chart"
                Chart lChart = new Chart();
                // Both bindings use this view model as source, and every series shares them, so
                // toggling ShowChartLegend or ShowChartValueLabels updates legend and value labels
                // of all series at once.
                Binding lChartLegend = new Binding("ShowChartLegend") { Source = this };
                Binding lChartValueLabels = new Binding("ShowChartValueLabels") { Source = this };
                #region "Title/Titles"
                lChart.Titles.Add(new Title() { Text = "" });
                #endregion
                lChart.ToolBarEnabled = false;
                lChart.ZoomingEnabled = true;
                lChart.CornerRadius = new CornerRadius(0);
                lChart.Margin = new Thickness(5);
                lChart.BorderThickness = new Thickness(1);
                lChart.BorderBrush = new SolidColorBrush(Converter.HexCodeToColor.FromHTML("#C8C8C8"));
                lChart.SmartLabelEnabled = true;
                lChart.ShadowEnabled = false;
                lChart.View3D = false;
                lChart.Theme = "Theme2";
                // Animation follows the program setting, while AnimatedUpdate lets later data
                // changes animate when animation is on.
                lChart.AnimationEnabled = ProgramSetting.AnimateCharts;
                lChart.AnimatedUpdate = true;
                #region "Tooltip"
                // The tooltip style is looked up by key in VisifireResources; the cast to Style
                // throws if the entry has another type, which ends in the catch block.
                lChart.ToolTips.Add(new Visifire.Charts.ToolTip() { Style = (Style)VisifireResources["ToolTipStyle"] });
                #endregion
                #region "AxesY"
                // A single primary Y axis carries the currency sign as suffix; every series below
                // sets AxisYType to Primary so they all share it.
                lChart.AxesY.Add(new Axis()
                {
                    AxisType = AxisTypes.Primary,                    
                    Suffix = Common.CurrencySigns,
                    Title = "",
                    Grids = new ChartGridCollection()
                    {
                        new ChartGrid()
                        {
                            InterlacedColor = new SolidColorBrush(Converter.HexCodeToColor.FromHTML("#f5f9fa"))
                        }
                    }
                });
                #endregion
                #region "AxesX"
                // Year and Month use date intervals with a format string. Quarter uses a plain
                // numeric axis whose labels come from the AxisXLabel mapping added per series. Any
                // other interval adds no X axis here.
                switch (SelectedValueInterval)
                {
                    case EValueInterval.Year:
                        {
                            lChart.AxesX.Add(new Axis()
                            {
                                IntervalType = IntervalTypes.Years,
                                Interval = 1,
                                ValueFormatString = "yyyy"
                            });
                            break;
                        }
                    case EValueInterval.Month:
                        {
                            lChart.AxesX.Add(new Axis()
                            {
                                IntervalType = IntervalTypes.Months,
                                Interval = 1,
                                ValueFormatString = "MMM yyyy"
                            });
                            break;
                        }
                    case EValueInterval.Quarter:
                        {
                            lChart.AxesX.Add(new Axis()
                            {
                                IntervalType = IntervalTypes.Number,
                                Interval = 1
                            });
                            break;
                        }
                }
                #endregion
                #region "Series"
                // The series are built from the filtered dictionary, not from ChartValues
                // directly. Each key yields one series, and the key is its legend text except
                // where the value group is "Revenue/Expenditure".
                Dictionary<String, List<ChartValue>> lChartValueItems = FilterZeroChartValues(ChartValues);

                foreach (String lChartValueItemName in lChartValueItems.Keys)
                {
                    DataSeries lColumnItem = new DataSeries()
                    {
                        RenderAs = RenderAs.Column,
                        IncludeDataPointsInLegend = false,
                        AxisYType = AxisTypes.Primary,
                        DataSource = lChartValueItems[lChartValueItemName]
                    };
                    // This binding is given only a path and no source, so it resolves against the
                    // DataContext the series inherits, unlike the legend and label bindings that
                    // point at this instance.
                    lColumnItem.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");
                    // DataMappings copy named properties of each ChartValue in DataSource onto the
                    // data point member of the same name. Swapping a Path, as the expenditure
                    // branches do, is how one list feeds different Y values.
                    lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "XValue", Path = "XValue" });
                    lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "Tag", Path = "Tag" });
                    lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "Name", Path = "Name" });
                    lColumnItem.SetBinding(DataSeries.LabelEnabledProperty, lChartValueLabels);

                    if (SelectedValueInterval == EValueInterval.Quarter)
                    {
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "AxisXLabel", Path = "AxisXLabel" });
                    }

                    // Only the three listed group values create a series here; for any other group
                    // nothing is added in this switch.
                    switch (SelectedYAxisValueGroup)
                    {                        
                        // Bank balance series are added unconditionally, even when all Y values
                        // are zero, unlike the revenue and expenditure branches below.
                        case VG_BANK_ACCOUNT_BALANCES:
                            {                                
                                lColumnItem.SetBinding(DataSeries.ShowInLegendProperty, lChartLegend);

                                lColumnItem.LegendText = lChartValueItemName;
                                lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = "YValue" });
                                lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = "YLabelText" });
                                lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = "ToolTipText" });
                                lChart.Series.Add(lColumnItem);
                                break;
                            }
                        case "Revenue/Expenditure":
                        case VG_CATEGORIES:
                            {
                                // Both operands are Boolean, so the non-short-circuit & gives the
                                // same result as &&.
                                if (SelectedYAxisValueGroup == VG_CATEGORIES & AsStackedColumn)
                                {
                                    lColumnItem.RenderAs = RenderAs.StackedColumn;
                                }
                                // The "Revenue/Expenditure" value type shares the revenue branch:
                                // this series shows YValue, and the matching expenditure series
                                // over Y2Value is built in the block after this switch.
                                switch (SelectedYAxisValueType)
                                {
                                    case "Revenue/Expenditure":
                                    case VT_REVENUE:
                                        {
                                            if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                                            {
                                                lColumnItem.Color = new SolidColorBrush(Colors.LimeGreen);
                                            }
                                            lColumnItem.SetBinding(DataSeries.ShowInLegendProperty, lChartLegend);
                                            if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                                            {
                                                lColumnItem.LegendText = Convert.ToString(lng.GetValue("Global", "LabelRevenue", "Einnahmen"));
                                            }
                                            else
                                            {
                                                lColumnItem.LegendText = lChartValueItemName;
                                            }

                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = "YValue" });
                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = "YLabelText" });
                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = "ToolTipText" });

                                            if (SelectedYAxisValueGroup == VG_CATEGORIES)
                                            {
                                                // For categories, each point's Enabled follows
                                                // IsYValueNotZero, so zero-valued points in an
                                                // otherwise shown series are disabled.
                                                lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "Enabled", Path = "IsYValueNotZero" });
                                            }

                                            // The series is kept only if at least one point has a
                                            // non-zero YValue. For YValues 0, 0, 5 it is added;
                                            // for 0, 0, 0 it is built and then dropped.
                                            if (lChartValueItems[lChartValueItemName].FindAll(lChartValue => lChartValue.YValue != 0).Count() > 0)
                                            {
                                                lChart.Series.Add(lColumnItem);
                                            }
                                            break;
                                        }
                                    case VT_EXPENDITURE:
                                        {
                                            if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                                            {
                                                lColumnItem.Color = new SolidColorBrush(Colors.IndianRed);
                                            }
                                            lColumnItem.SetBinding(DataSeries.ShowInLegendProperty, lChartLegend);
                                            if (SelectedYAxisValueGroup == VG_CATEGORIES)
                                            {
                                                lColumnItem.LegendText = lChartValueItemName;                                                
                                            }

                                            // Expenditure reads the second value set: Y2Value,
                                            // Y2LabelText and ToolTipText2 are mapped onto the
                                            // standard YValue, LabelText and ToolTipText members.
                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = "Y2Value" });
                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = "Y2LabelText" });
                                            lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = "ToolTipText2" });
                                            
                                            if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                                            {
                                                lColumnItem.LegendText = (String)lng.GetValue("Global", "LabelExpenditure", "Ausgaben");
                                            }
                                            else
                                            {
                                                lColumnItem.LegendText = lChartValueItemName;
                                            }

                                            // Same rule as for revenue, but tested on Y2Value: a
                                            // series whose expenditure values are all zero is not
                                            // added.
                                            if (lChartValueItems[lChartValueItemName].FindAll(lChartValue => lChartValue.Y2Value != 0).Count() > 0)
                                            {                                                
                                                lChart.Series.Add(lColumnItem);
                                            }
                                            break;
                                        }
                                }
                                // Clicks on category columns are routed to
                                // CategoryChartItemClicked. The handler is attached even when the
                                // series was not added to the chart.
                                if (SelectedYAxisValueGroup == VG_CATEGORIES) {
                                    lColumnItem.MouseLeftButtonUp += CategoryChartItemClicked;
                                }
                                break;
                            }
                    }

                    // For the "Revenue/Expenditure" value type a second series is built from the
                    // same list so that revenue and expenditure appear side by side per X value.
                    // The group test also admits groups the switch above ignored.
                    if (SelectedYAxisValueGroup != VG_BANK_ACCOUNT_BALANCES && SelectedYAxisValueType == "Revenue/Expenditure")
                    {
                        // The local variable is reused; the revenue series built above is already
                        // in lChart.Series or was dropped, so replacing the reference does not
                        // affect it.
                        lColumnItem = new DataSeries()
                        {
                            RenderAs = AsStackedColumn ? RenderAs.StackedColumn : RenderAs.Column,
                            DataSource = lChartValueItems[lChartValueItemName],
                            IncludeDataPointsInLegend = false,
                            AxisYType = AxisTypes.Primary
                        };
                        lColumnItem.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");

                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "XValue", Path = "XValue" });
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = "Y2Value" });
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = "ToolTipText2" });
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "Tag", Path = "Tag" });
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "Name", Path = "Name" });
                        lColumnItem.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = "Y2LabelText" });

                        lColumnItem.SetBinding(DataSeries.ShowInLegendProperty, lChartLegend);
                        lColumnItem.SetBinding(DataSeries.LabelEnabledProperty, lChartValueLabels);

                        // Red here matches the expenditure colour of the single-series expenditure
                        // branch, against the green revenue series.
                        if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                        {
                            lColumnItem.Color = new SolidColorBrush(Colors.IndianRed);
                        }

                        if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                        {
                            lColumnItem.LegendText = (String)lng.GetValue("Global", "LabelExpenditure", "Ausgaben");
                        }
                        else
                        {
                            lColumnItem.LegendText = lChartValueItemName;
                        }

                        if (SelectedYAxisValueGroup == VG_CATEGORIES)
                        {
                            lColumnItem.MouseLeftButtonUp += CategoryChartItemClicked;
                        }

                        // As in the expenditure branch, this series is kept only when some Y2Value
                        // is non-zero, so a period set with no expenses shows only the revenue
                        // columns.
                        if (lChartValueItems[lChartValueItemName].FindAll(lChartValue => lChartValue.Y2Value != 0).Count() > 0)
                        {
                            lChart.Series.Add(lColumnItem);
                        }
                    }
                }
                #endregion
                // The chart is assigned only after all series are in place, so bindings on Chart
                // never see a partly built chart; on an exception this line is skipped and the old
                // chart stays.
                Chart = lChart;
                #endregion
            }
            catch (Exception e)
            {
                // The user sees the localized error text followed by the exception message; the
                // handler call after it receives a new exception built from the original with a
                // label.
                App.ShowMsgBox(lng.GetValue("Statistic", "CreateChartError", "Beim Erstellen des Diagrammes ist ein Fehler aufgetreten.") + Environment.NewLine + e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(Common.CreateNewException("Sub [CreateBarChart]", e), true);
            }
        }
        #endregion
    }
}
