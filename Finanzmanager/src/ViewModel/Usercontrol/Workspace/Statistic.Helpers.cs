/*
 * Helpers for the statistics workspace that reshape and prune the per-series chart data and manage
 * the view's lifecycle. Dated chart values can be merged into quarter buckets, with quarter start
 * and end dates available for range work. For category charts other than line charts, entries
 * whose selected value type is zero are dropped. Disposal detaches the property, repository and
 * chart click handlers, and initialization runs once the view is ready, unless the control is only
 * pre-rendering.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.Control;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Visifire.Charts;
using Visifire.Commons;
using Common = Finanzmanager.Utilities.Common;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public partial class Statistic : WorkspaceBase
    {
        #region Methods

        /// <summary>
        /// Sums each series' values into one entry per quarter, processing values in date order.
        /// With numeric X values, the bucket is XValueStart plus the quarter, where a start of 1
        /// counts as 0. For example, 15 May with start 0 gives X = 2. The year is not part of that
        /// number, so the same quarter of different years lands in one bucket. The string form "Q2
        /// 2024" keeps the years apart. Any failure is rethrown wrapped with the function name.
        /// </summary>
        private Dictionary<string, List<ChartValue>> MergeToQuarter(Dictionary<string, List<ChartValue>> ValuesToMerge, int XValueStart, bool ShortAxisLabel, bool UseQuarterStringNamesInsteadOfDates = false)
        {
            try
            {
                Dictionary<string, List<ChartValue>> lRes = new();
                string lAxisXLabel = string.Empty;

                if (XValueStart == 1)
                {
                    XValueStart = 0;
                }

                foreach (string lValuePair in ValuesToMerge.Keys)
                {
                    if (!lRes.ContainsKey(lValuePair))
                    {
                        lRes.Add(lValuePair, new List<ChartValue>());
                    }

                    foreach (ChartValue lChartValue in ValuesToMerge[lValuePair].OrderBy(lChartValue => Convert.ToDateTime(lChartValue.XValue)))
                    {
                        // The long label reads like "2. Quartal 2024", with the word taken from
                        // the localized text and "Quartal" as the default. The short label reads
                        // like "2/2024".
                        if (!ShortAxisLabel)
                        {
                            lAxisXLabel = ". " + lng.GetValue("Statistic", "IntervallQuarter", "Quartal") + " ";
                        }
                        else
                        {
                            lAxisXLabel = "/";
                        }

                        if (Common.IsDate(lChartValue.XValue))
                        {
                            lAxisXLabel += Convert.ToDateTime(lChartValue.XValue).Year.ToString();
                        }

                        int lQuarter = Common.GetQuarter(Convert.ToDateTime(lChartValue.XValue));
                        object lXValue;

                        if (!UseQuarterStringNamesInsteadOfDates)
                        {
                            lXValue = XValueStart + lQuarter;
                        }
                        else
                        {
                            lXValue = string.Format("Q{0} {1}", lQuarter, Convert.ToDateTime(lChartValue.XValue).Year);
                        }

                        // An entry already created for this X value of the series receives the
                        // sums, so a new entry is only made for the first value of each bucket.
                        // Tag and Name come from that first value.
                        ChartValue lResChartValue = lRes[lValuePair].Find(lChartValue => string.Equals(lChartValue.XValue, lXValue));

                        if (lResChartValue == null)
                        {
                            lResChartValue = new ChartValue { XValue = lXValue, X2Value = lXValue, Tag = lChartValue.Tag, Name = lChartValue.Name, AxisXLabel = lQuarter.ToString() + lAxisXLabel };

                            if (!lRes[lValuePair].Contains(lResChartValue))
                            {
                                lRes[lValuePair].Add(lResChartValue);
                            }
                        }

                        // Tooltips are rebuilt after each addition, so they show the running
                        // totals as name plus formatted currency.
                        lResChartValue.Y2Value += lChartValue.Y2Value;
                        lResChartValue.YValue += lChartValue.YValue;
                        lResChartValue.ToolTipText = lResChartValue.Name + ", " + Common.FormatCurrency(lResChartValue.YValue);
                        lResChartValue.ToolTipText2 = lResChartValue.Name + ", " + Common.FormatCurrency(lResChartValue.Y2Value);
                    }
                }

                return lRes;
            }
            catch (Exception ex)
            {
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [MergeToQuater]", ex);
            }
        }

        private DateTime GetQuarterStart(DateTime EvaluationDate)
        {
            // Months 1, 4, 7 and 10 start a quarter. For example, 10 May steps back to April and
            // returns 1 Apr of that year. The day of month is discarded on return.
            while (EvaluationDate.Month % 3 != 1)
            {
                EvaluationDate = EvaluationDate.AddMonths(-1);
            }

            return new DateTime(EvaluationDate.Year, EvaluationDate.Month, 1);
        }

        /// <summary>
        /// Moves forward to month 3, 6, 9 or 12 and returns that month's last day. For example, 10
        /// May steps to June and returns 30 Jun. A day clamped by AddMonths does not matter,
        /// because the day is replaced.
        /// </summary>
        private DateTime GetQuarterEnd(DateTime EvaluationDate)
        {
            while (EvaluationDate.Month % 3 != 0)
            {
                EvaluationDate = EvaluationDate.AddMonths(1);
            }

            return new DateTime(EvaluationDate.Year, EvaluationDate.Month, DateTime.DaysInMonth(EvaluationDate.Year, EvaluationDate.Month));
        }

        /// <summary>
        /// Pruning applies only to non-line charts grouped by categories. Otherwise the input
        /// dictionary is returned unchanged.
        /// </summary>
        private Dictionary<string, List<ChartValue>> FilterZeroChartValues(Dictionary<string, List<ChartValue>> valuePairs)
        {
            if (SelectedChartType != "Line" && SelectedYAxisValueGroup == VG_CATEGORIES)
            {
                Dictionary<string, List<ChartValue>> lRes = new();

                foreach (string lValuePair in valuePairs.Keys)
                {
                    // Keys come from valuePairs, but the lists are read from ChartValues, so every
                    // key must also exist there.
                    List<ChartValue> lChartValues = new();

                    foreach (ChartValue lChartValue in ChartValues[lValuePair])
                    {
                        // Revenue keeps entries with a nonzero YValue, expenditure keeps those
                        // with a nonzero Y2Value, and the combined type keeps an entry if either
                        // is nonzero. Any other value type keeps nothing.
                        switch (SelectedYAxisValueType)
                        {
                            case VT_REVENUE:
                                if (lChartValue.YValue != 0)
                                {
                                    lChartValues.Add(lChartValue);
                                }

                                break;

                            case VT_EXPENDITURE:
                                if (lChartValue.Y2Value != 0)
                                {
                                    lChartValues.Add(lChartValue);
                                }

                                break;

                            case "Revenue/Expenditure":
                                if (lChartValue.Y2Value != 0 || lChartValue.YValue != 0)
                                {
                                    lChartValues.Add(lChartValue);
                                }

                                break;
                        }
                    }

                    // Series left without entries are omitted from the result entirely.
                    if (lChartValues.Count > 0)
                    {
                        lRes.Add(lValuePair, lChartValues);
                    }
                }

                return lRes;
            }
            else
            {
                return valuePairs;
            }
        }

        /// <summary>
        /// Switching to this view needs no extra work here.
        /// </summary>
        public override void isSwitchToView()
        {
        }

        protected override void Dispose(bool disposing)
        {
            // After the base disposal, the event subscriptions are removed so that the shared
            // ProgramInfo no longer holds this instance through its handlers.
            base.Dispose(disposing);
            PropertyChanged -= Statistic_PropertyChanged;
            ProgramInfo.RepositoryUpdated -= RepositoryUpdated;
            ProgramInfo.PropertyChanged -= ProgramInfos_PropertyChanged;

            // The click handler is only removed from the series while the chart is grouped by
            // categories.
            if (Chart != null && Chart.Series != null && SelectedYAxisValueGroup == VG_CATEGORIES)
            {
                Chart.Series.ForEach(delegate (DataSeries lDataSeries)
                {
                    if (SelectedYAxisValueGroup == VG_CATEGORIES)
                    {
                        ((VisifireElement)lDataSeries).MouseLeftButtonUp -= CategoryChartItemClicked;
                    }
                });
            }
        }

        public override void ExecuteWhenViewReady()
        {
            base.ExecuteWhenViewReady();

            // A pre-render instance skips Initialize and so loads no data.
            if (!IsPreRenderControl)
            {
                Initialize();
            }
        }

        #endregion Methods
    }
}
