/*
 * Builds a Visifire pie chart from the grouped values in ChartValues and stores it in Chart,
 * rebuilding the whole chart on each call. Each key's list is reduced to one slice, then slices
 * are filtered and renamed by the selected value group and value type. The pie series is then told
 * which ChartValue properties supply each slice's value, label and tooltip. Legend and label
 * visibility are bound to ShowChartLegend and ShowChartValueLabels on this instance, so toggling
 * them updates the chart without a rebuild. For revenue/expenditure charts, a colour set is built
 * whose brush order has to match the order of the kept slices.
 */
using DevExpress.Xpf.Charts;
using Finanzmanager.Classes.Functions.Converter;
using Finanzmanager.Model;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Visifire.Charts;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public partial class Statistic : WorkspaceBase
    {
        private void CreatePieChart()
        {
            // When called off the UI thread, the method queues itself on the application
            // dispatcher and returns. The chart is built from WPF objects, which belong to the
            // thread that creates them.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.BeginInvoke(new System.Action(delegate { CreatePieChart(); }));
                return;
            }
            #region Default Chart
            // Each call replaces Chart with a fresh instance, so no series or colour sets from an
            // earlier build carry over.
            Chart = new Visifire.Charts.Chart();
            // Both bindings set Source to this view model, so they follow its properties rather
            // than the series' data context.
            Binding Bindshowinlegend = new Binding("ShowChartLegend") { Source = this };
            Binding Bindlabelenabled = new Binding("ShowChartValueLabels") { Source = this };
            Chart.Titles.Add(new Visifire.Charts.Title() { Text = "" });
            Chart.ToolBarEnabled = false;
            Chart.ZoomingEnabled = true;
            Chart.CornerRadius = new CornerRadius(0);
            Chart.Margin = new Thickness(5);
            Chart.BorderThickness = new Thickness(1);
            Chart.BorderBrush = new SolidColorBrush(HexCodeToColor.FromHTML("#C8C8C8"));
            Chart.SmartLabelEnabled = true;
            Chart.ShadowEnabled = false;
            Chart.View3D = true;
            Chart.Theme = "Theme2";
            Chart.AnimatedUpdate = true;
            // The animation setting is copied rather than bound, so a later change only applies on
            // the next rebuild.
            Chart.AnimationEnabled = ProgramSetting.AnimateCharts;
            Chart.ToolTips.Add(new Visifire.Charts.ToolTip() { Style = (Style)VisifireResources["ToolTipStyle"] });
            #endregion
            var chartvalues = new List<ChartValue>();
            bool revenueSliceShown = true, expenditureSliceShown = true;
            #region set  chart values
            // When a key has more than one entry, the entries are summed into one slice, except
            // for bank account balances. In that case, as with single entries, only the last entry
            // is used as-is. For example, entries with YValue 10, 20 and 5 give one slice with
            // YValue 35. Keys with empty lists add nothing.
            foreach (var key in ChartValues.Keys)
            {
                if (ChartValues[key].Count() > 1 && SelectedYAxisValueGroup != VG_BANK_ACCOUNT_BALANCES)
                {
                    // Summing works on a copy made from the first entry, and the loop starts at
                    // index 1 so that entry is not counted twice.
                    chartvalues.Add(new ChartValue(ChartValues[key].First()));
                    for (var i = 1; i <= ChartValues[key].Count() - 1; i++)
                    {
                        chartvalues.Last().Y2Value = chartvalues.Last().Y2Value + ChartValues[key][i].Y2Value;
                        chartvalues.Last().YValue = chartvalues.Last().YValue + ChartValues[key][i].YValue;
                        // Tooltip texts are rewritten on every pass, so only the final pass's text
                        // remains, showing the full total. In the else branch, the label name
                        // comes from the last entry.
                        if (SelectedYAxisValueGroup == "Revenue/Expenditure")
                        {
                            chartvalues.Last().ToolTipText = $"{lng.GetValue("Global", "LabelRevenue", "Einnahmen")}, {$"{chartvalues.Last().YValue:C2}"}";
                            chartvalues.Last().ToolTipText2 = $"{lng.GetValue("Global", "LabelExpenditure", "Ausgaben")}, {$"{chartvalues.Last().Y2Value:C2}"}";
                        }
                        else
                        {
                            chartvalues.Last().ToolTipText = $"{ChartValues[key][i].Name}, {$"{chartvalues.Last().YValue:C2}"}";
                            chartvalues.Last().ToolTipText2 = $"{ChartValues[key][i].Name}, {$"{chartvalues.Last().Y2Value:C2}"}";
                        }
                    }
                }
                else
                    if (ChartValues[key].Count() > 0)
                        chartvalues.Add(ChartValues[key].Last());
            }
            // Keeps only the slices whose displayed value is positive. Which value is checked
            // depends on the group and the type.
            switch (SelectedYAxisValueGroup)
            {
                case VG_BANK_ACCOUNT_BALANCES:
                    chartvalues = chartvalues.Where(lChartValue => lChartValue.YValue > 0).ToList();

                    break;
                case VG_CATEGORIES:

                    // For categories, revenue is tested on YValue and expenditure on Y2Value. Any
                    // other value type leaves the list unfiltered.
                    if (SelectedYAxisValueType == VT_REVENUE) chartvalues = chartvalues.Where(lChartValue => lChartValue.YValue > 0).ToList();
                    if (SelectedYAxisValueType == VT_EXPENDITURE) chartvalues = chartvalues.Where(lChartValue => lChartValue.Y2Value > 0).ToList();

                    break;

                case "Revenue/Expenditure":

                    switch (SelectedYAxisValueType)
                    {
                        case "Revenue/Expenditure":

                            ChartValue iC1 = null;
                            ChartValue iC2 = null;

                            // Find returns the first match or null, so at most one revenue slice
                            // and one expenditure slice survive. For example, with A(Y=0, Y2=50)
                            // and B(Y=30, Y2=0), revenue copies B and expenditure copies A.
                            iC1 = chartvalues.Find(lChartValue => lChartValue.YValue > 0);
                            iC2 = chartvalues.Find(lChartValue => lChartValue.Y2Value > 0);

                            if (iC1 != null)
                            {
                                iC1 = new ChartValue(iC1);
                                iC1.Name = lng.GetValue("Global", "LabelRevenue", "Einnahmen");
                            }
                            if (iC2 != null)
                            {
                                // The expenditure copy moves its Y2 value, label and tooltip into
                                // the Y fields. This lets both slices use the same YValue and
                                // ToolTipText mappings below.
                                iC2 = new ChartValue(iC2);
                                iC2.Name = lng.GetValue("Global", "LabelExpenditure", "Ausgaben");
                                iC2.YLabelText = iC2.Y2LabelText;
                                iC2.ToolTipText = iC2.ToolTipText2;
                                iC2.YValue = iC2.Y2Value;
                            }

                            // If either side has no positive value, that side is left out of the
                            // list.
                            revenueSliceShown = iC1 != null;
                            expenditureSliceShown = iC2 != null;
                            // Revenue always comes before expenditure. The colour set below relies
                            // on this order.
                            chartvalues = new List<ChartValue>() { iC1, iC2 }.Where(lChartValue => lChartValue != null).ToList();

                            break;
                        case VT_REVENUE:

                            chartvalues = chartvalues.Where(lChartValue => lChartValue.YValue > 0).ToList();
                            // Every remaining slice gets the same localized name, so they all
                            // share one label.
                            chartvalues.ForEach(lChartValue => lChartValue.Name = lng.GetValue("Global", "LabelRevenue", "Einnahmen"));
                            break;
                        case VT_EXPENDITURE:

                            chartvalues = chartvalues.Where(lChartValue => lChartValue.Y2Value > 0).ToList();
                            chartvalues.ForEach(lChartValue => lChartValue.Name = lng.GetValue("Global", "LabelExpenditure", "Ausgaben"));

                            break;
                    }
                    break;
            }
            #endregion
            #region set series
            DataSeries pieseries = new DataSeries { RenderAs = RenderAs.Pie };
            pieseries.DataSource = chartvalues;
            // This binding has no Source, so its path resolves against the series' inherited data
            // context.
            pieseries.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");
            // Name supplies the slice and legend label. Tag is passed through to the data point so
            // a click handler can read it.
            pieseries.DataMappings.Add(new DataMapping() { MemberName = "AxisXLabel", Path = "Name" });
            pieseries.DataMappings.Add(new DataMapping() { MemberName = "Tag", Path = "Tag" });
            // Brushes are added in slice order, green for revenue and red for expenditure. In
            // combined mode, a side that was dropped also loses its brush, so the remaining slice
            // keeps its own colour.
            if (SelectedYAxisValueGroup == "Revenue/Expenditure")
            {
                var customcolorset = new ColorSet();
                customcolorset.Id = "CustomColorSet";
                if (SelectedYAxisValueType == VT_REVENUE || (SelectedYAxisValueType == "Revenue/Expenditure" && revenueSliceShown))
                {
                    customcolorset.Brushes.Add(new SolidColorBrush() { Color = HexCodeToColor.FromHTML("#269C26") });
                }
                if (SelectedYAxisValueType == VT_EXPENDITURE || (SelectedYAxisValueType == "Revenue/Expenditure" && expenditureSliceShown))
                {
                    customcolorset.Brushes.Add(new SolidColorBrush() { Color = Colors.IndianRed });
                }
                Chart.ColorSets = new ColorSets();
                Chart.ColorSets.Add(customcolorset);
                Chart.ColorSet = customcolorset.Id;
            }
            // Chooses which ChartValue properties feed each slice's value, label text and tooltip.
            switch (SelectedYAxisValueGroup)
            {
                case VG_BANK_ACCOUNT_BALANCES:
                    {
                        pieseries.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = "YValue" });
                        pieseries.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = "ToolTipText" });
                        pieseries.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = "ToolTipText" });
                        break;
                    }

                case VG_CATEGORIES:
                case "Revenue/Expenditure":
                    {
                        // Combined mode always maps the Y fields, because the expenditure slice
                        // already carries its values there. The ternaries resolve to the same path
                        // either way.
                        if (SelectedYAxisValueType == "Revenue/Expenditure")
                        {
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "YValue" : "YValue") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText") });
                        }
                        else if (SelectedYAxisValueType == VT_REVENUE)
                        {
                            // Revenue reads YValue and ToolTipText.
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "YValue" : "Y2Value") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText2") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText2") });
                        }
                        else if (SelectedYAxisValueType == VT_EXPENDITURE)
                        {
                            // Expenditure reads Y2Value and ToolTipText2. A value type other than
                            // these three adds no value mapping.
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "YValue", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "YValue" : "Y2Value") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "LabelText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText2") });
                            pieseries.DataMappings.Add(new DataMapping() { MemberName = "ToolTipText", Path = ((SelectedYAxisValueType == VT_REVENUE) ? "ToolTipText" : "ToolTipText2") });
                        }
                        // Only category slices react to clicks.
                        if (SelectedYAxisValueGroup == VG_CATEGORIES)
                            pieseries.MouseLeftButtonUp += CategoryChartItemClicked;
                        break;
                    }
            }
            // Visibility bindings are attached last, just before the finished series is added to
            // the new chart.
            pieseries.SetBinding(DataSeries.ShowInLegendProperty, Bindshowinlegend);
            pieseries.SetBinding(DataSeries.LabelEnabledProperty, Bindlabelenabled);
            Chart.Series.Add(pieseries);
            #endregion
        }
    }
}
