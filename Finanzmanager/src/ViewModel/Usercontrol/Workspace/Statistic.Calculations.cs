/*
 * Turns the bookings in Basis4Calculation into chart series and chart titles for the statistics
 * workspace. CalculateBookings and CalculateCategories both clear ChartValues and then refill it.
 * CalculateBookings builds one series of revenue and expenditure totals per month, quarter or
 * year. CalculateCategories builds one series per category and can roll sub-categories up into
 * main categories. Both keep only bookings between CalculateFrom and CalculateUntil, skip offset
 * bookings unless ProgramSetting.ConsiderOffsetBookings is set, and add revenue to YValue and
 * every other kind to Y2Value. CreateChartTitles totals whatever ChartValues holds, so its
 * subtitle reflects whichever calculation ran last.
 */
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.Control;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    /// <summary>Klasse für weitere Statisiken</summary>
    public partial class Statistic : WorkspaceBase
    {
        #region CreateChartTitles
        /// <summary>
        /// Builds a bold grey main title from the value group and the date range, plus a second,
        /// smaller grey title lCT that shows the totals summed over every value in ChartValues.
        /// </summary>
        private void CreateChartTitles()
        {
            // Any exception is swallowed, so a failure part-way leaves ChartTitles with whatever
            // had been added so far, possibly nothing.
            try
            {
                ChartTitles.Clear();
                string title = "";
                // lCT.Text first holds a format string with {0}..{2} placeholders and is filled by
                // string.Format only after the loop. If ChartValues has no values it stays empty,
                // and the subtitle is added with empty text.
                ChartTitle lCT = new ChartTitle() { Text = "", Color = "#808080", FontSize = 10 };
                switch (SelectedYAxisValueGroup)
                {
                    // Bank account balances get only a main title, so lCT keeps an empty text.
                    case VG_BANK_ACCOUNT_BALANCES:
                        title = lng.GetValue("Statistic", "TxtTitleBankaccount", "Kontostände");
                        break;
                    case "Revenue/Expenditure":
                    case VG_CATEGORIES:
                        // lRSum holds the total being shown: revenue for the revenue types, but
                        // the expenditure sum in the final else branch. lESum is used only by the
                        // combined type.
                        decimal lRSum = 0, lESum = 0, remaining = 0;
                        // The categories title is set before the loop, so the IsNullOrEmpty checks
                        // inside leave it in place. Otherwise the first value sets a title that
                        // fits the value type.
                        if (SelectedYAxisValueGroup == VG_CATEGORIES)
                            title = lng.GetValue("Statistic", "TxtTitleCategories", "Kategorieauswertung");
                        string LabelRevenue = lng.GetValue("Global", "LabelRevenue", "Einnahmen");
                        string LabelExpenditure = lng.GetValue("Global", "LabelExpenditure", "Ausgaben");
                        string RemainLabel = lng.GetValue("Global", "AnnualCaptionRemaining", "Verbleibend");
                        // The sums run over every series, so with several category series the
                        // subtitle shows the grand total across all categories.
                        foreach (string lKey in ChartValues.Keys)
                        {
                            foreach (ChartValue lChartValue in ChartValues[lKey])
                            {
                                if (SelectedYAxisValueType == "Revenue/Expenditure")
                                {
                                    if (string.IsNullOrEmpty(title))
                                        title = lng.GetValue("Statistic", "TxtTitleRevenueExpenditure", "Einnahmen und Ausgaben");
                                    // The doubled braces produce literal {0}, {1} and {2} in the
                                    // interpolated string, which stay as placeholders for the
                                    // string.Format call after the loop.
                                    lCT.Text = $"({LabelRevenue}: {{0}}    {LabelExpenditure}: {{1}}    {RemainLabel}: {{2}})";
                                    lRSum += lChartValue.YValue;
                                    lESum += lChartValue.Y2Value;
                                    // Recomputed after each value, so it ends as the final
                                    // difference. For example, revenue of 100 and 50 against
                                    // expenditure of 80 gives lRSum 150, lESum 80 and remaining
                                    // 70.
                                    remaining = lRSum - lESum;
                                }
                                else if (SelectedYAxisValueType == VT_REVENUE)
                                {
                                    if (string.IsNullOrEmpty(title))
                                        title = LabelRevenue;
                                    lCT.Text = $"({LabelRevenue}: {{0}})";
                                    lRSum += lChartValue.YValue;
                                }
                                else
                                {
                                    if (string.IsNullOrEmpty(title))
                                        title = LabelExpenditure;
                                    lCT.Text = $"({LabelExpenditure}: {{0}})";
                                    lRSum += lChartValue.Y2Value;
                                }
                            }
                        }
                        // Extra arguments are ignored by string.Format, so the one-placeholder
                        // texts take only lRSum.
                        lCT.Text = string.Format(lCT.Text, Common.FormatCurrency(lRSum), Common.FormatCurrency(lESum), Common.FormatCurrency(remaining));
                        break;
                    default:
                        break;
                }
                // When both dates fall in the same year, the year is removed from each short date
                // string. With a date formatted as 01.03.2023, Replace leaves "01.03.".
                if (!CalculateFrom.Year.Equals(CalculateUntil.Year))
                    ChartTitles.Add(new ChartTitle { Text = title + " " + lng.GetValue("Global", "From", "vom") + $" {CalculateFrom.ToShortDateString()} " + lng.GetValue("Global", "Until", "bis") + $" {CalculateUntil.ToShortDateString()}" });
                else
                    ChartTitles.Add(new ChartTitle { Text = title + " " + lng.GetValue("Global", "From", "vom") + " " + CalculateFrom.ToShortDateString().Replace(CalculateFrom.Year.ToString(), "") + " " + lng.GetValue("Global", "Until", "bis") + " " + CalculateUntil.ToShortDateString().Replace(CalculateUntil.Year.ToString(), "") });
                if (ChartTitles != null && ChartTitles.Count > 0)
                {
                    ChartTitles[0].Color = "#808080";
                    ChartTitles[0].FontWeight = FontWeights.Bold;
                    // The subtitle is always added after the main title, so it sits at index 1.
                    ChartTitles.Add(lCT);
                }
            }
            catch (Exception)
            {
                /* ignore */
            }
        }
        #endregion CreateChartTitles

        #region CalculateBookings

        /// <summary>
        /// Produces a single series keyed by SelectedChartType. Bookings are grouped by calendar
        /// year in date order, and each year's values are appended in turn, so the series runs
        /// chronologically.
        /// </summary>
        private void CalculateBookings()
        {
            try
            {
                ChartValues.Clear();
                // The empty series is added before the count check, so with no bookings the chart
                // still has one series, with no values.
                ChartValues.Add(SelectedChartType, new List<ChartValue>());
                if (Basis4Calculation.Count <= 0)
                    return;

                foreach (var field in Basis4Calculation.OrderBy(lBooking => lBooking.Date).GroupBy(lBooking => lBooking.Date.Year))
                {
                    List<ChartValue> lChartValues = new List<ChartValue>();
                    if (field != null)
                    {   //[Monat]
                        // Month and quarter both start from per-month values; quarters are merged
                        // from those twelve-or-fewer monthly values afterwards.
                        if (SelectedValueInterval == EValueInterval.Month || SelectedValueInterval == EValueInterval.Quarter)
                        {
                            for (byte lMonth = 1; lMonth <= 12; lMonth++)
                            {
                                // Only months accepted by IsMonthOk for this year and the selected
                                // range get a chart value. A month that is accepted but has no
                                // bookings still gets a value of zero.
                                if (IsMonthOk(lMonth, field.Key.ToString(), CalculateFrom, CalculateUntil))
                                {
                                    ChartValue lChartValue = new ChartValue { XValue = new DateTime(field.Key, lMonth, 1), X2Value = new DateTime(field.Key, lMonth, 1), AxisXLabel = new DateTime(field.Key, lMonth, 1) };
                                    // Month content comes from the Main view model resolved
                                    // through the Unity container. The date check below still
                                    // applies, because a month at the edge of the range can
                                    // contain bookings outside it.
                                    foreach (Booking lBooking in Microsoft.Practices.Unity.UnityContainerExtensions.Resolve<Main>(IUContainer).Booking.GetMonthContent(field.Key.ToString(), lMonth, Basis4Calculation))
                                    {
                                        if (lBooking.Date <= CalculateUntil.Date && lBooking.Date >= CalculateFrom.Date)
                                        {
                                            if (ProgramSetting.ConsiderOffsetBookings || !lBooking.IsOffsetBooking)
                                            {
                                                // AddValueBaseBooking is called only for bookings
                                                // that actually count toward a chart value.
                                                AddValueBaseBooking(lBooking);
                                                if (lBooking.Kind == Booking.Revenue)
                                                    lChartValue.YValue += lBooking.Amount;
                                                else
                                                    lChartValue.Y2Value += lBooking.Amount;  //--> Y2Value-->Ausgabe
                                            }
                                        }
                                    }
                                    lChartValue.ToolTipText = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + ", " + Common.FormatCurrency(lChartValue.YValue);
                                    lChartValue.ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + ", " + Common.FormatCurrency(lChartValue.Y2Value);
                                    lChartValues.Add(lChartValue);
                                }
                            }
                            if (SelectedValueInterval == EValueInterval.Quarter)
                            {
                                // The start value is 1 while the series is still empty, which is
                                // the case for the first year.
                                int lStart = Convert.ToInt32(ChartValues[SelectedChartType].Count.Equals(0) ? 1 : Convert.ToInt32(ChartValues[SelectedChartType].Last().XValue));
                                TimeSpan diff = CalculateUntil.Date - CalculateFrom.Date;
                                // Ranges longer than 365 days pass true to MergeToQuarter.
                                bool lCalcQrt = diff.TotalDays > 365;
                                // The year's monthly values are wrapped in a one-entry dictionary
                                // keyed by the year string, and only the merged list under that
                                // same key is appended.
                                ChartValues[SelectedChartType].AddRange(MergeToQuarter(new Dictionary<string, List<ChartValue>>() { { field.Key.ToString(), lChartValues } }, lStart, lCalcQrt)[field.Key.ToString()]);
                                // Tooltips are rebuilt for the whole series after merging, because
                                // merged quarter values carry new sums.
                                foreach (ChartValue item in ChartValues[SelectedChartType])
                                {
                                    item.ToolTipText = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + ", " + Common.FormatCurrency(item.YValue);
                                    item.ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + ", " + Common.FormatCurrency(item.Y2Value);
                                }
                            }
                            else
                                ChartValues[SelectedChartType].AddRange(lChartValues);
                        }
                        else if (SelectedValueInterval == EValueInterval.Year)
                        {
                            List<Booking> lBookings = Microsoft.Practices.Unity.UnityContainerExtensions.Resolve<Main>(IUContainer).Booking.GetYearContent(field.Key.ToString(), Basis4Calculation);
                            // Yearly mode yields one value per year, dated 1 January, holding the
                            // year's revenue and expenditure totals.
                            ChartValue lChartValue = new ChartValue { AxisXLabel = new DateTime(field.Key, 1, 1), XValue = new DateTime(field.Key, 1, 1), X2Value = new DateTime(field.Key, 1, 1) };

                            foreach (Booking lBooking in lBookings)
                            {
                                if (lBooking.Date <= CalculateUntil.Date && lBooking.Date >= CalculateFrom.Date)
                                {
                                    if (ProgramSetting.ConsiderOffsetBookings || !lBooking.IsOffsetBooking)
                                    {
                                        AddValueBaseBooking(lBooking);
                                        if (lBooking.Kind == Booking.Revenue)
                                            lChartValue.YValue += lBooking.Amount;
                                        else
                                            lChartValue.Y2Value += lBooking.Amount;
                                    }
                                }
                            }
                            lChartValue.ToolTipText = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + ", " + Common.FormatCurrency(lChartValue.YValue);
                            lChartValue.ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + ", " + Common.FormatCurrency(lChartValue.Y2Value);
                            ChartValues[SelectedChartType].Add(lChartValue);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure is rethrown wrapped with the method name, unlike CreateChartTitles,
                // which swallows errors.
                throw Classes.Functions.Common.CreateNewException("Sub [CalculateBookings]", ex);
            }
        }
        #endregion CalculateBookings

        #region CalculateCategories
        /// <summary>
        /// Builds one series per category, keyed by the category's FullName. Only child categories
        /// whose parent is ticked in TrvCategories are evaluated.
        /// </summary>
        private void CalculateCategories()
        {
            try
            {
                ChartValues.Clear();
                // The selected IDs are read before the empty check. With no bookings, ChartValues
                // stays empty rather than holding an empty series.
                List<int> SelectedCategoryIDs = GetTrvSelectedIds(TrvCategories);
                if (Basis4Calculation.Count <= 0)
                    return;
                List<ChartValue> lChartValues = new List<ChartValue>();
                foreach (var cat in ProgramInfo.Categories.FindAll(C => C.isChild && SelectedCategoryIDs.Contains(C.ParentID)))
                {
                    List<ChartValue> ChartValuesOfCategory = new List<ChartValue>();
                    for (int year = CalculateFrom.Year; year <= CalculateUntil.Year; year++)
                    {
                        for (byte month = 1; month <= 12; month++)
                        {
                            // In yearly mode every month maps to 1 January, so the Find below
                            // returns the same value each month, and all twelve months accumulate
                            // into one yearly value.
                            DateTime xValue = new DateTime();
                            if (SelectedValueInterval == EValueInterval.Month || SelectedValueInterval == EValueInterval.Quarter)
                                xValue = new DateTime(year, month, 1);
                            else if (SelectedValueInterval == EValueInterval.Year)
                                xValue = new DateTime(year, 1, 1);

                            if (IsMonthOk(month, year.ToString(), CalculateFrom, CalculateUntil))
                            {
                                ChartValue _lChartValue = ChartValuesOfCategory.Find(CV => (DateTime)CV.XValue == xValue);
                                if (_lChartValue == null)
                                {
                                    _lChartValue = new ChartValue() { Name = cat.FullName, Tag = cat.ID, Data = cat, XValue = xValue, X2Value = xValue, AxisXLabel = xValue };
                                    ChartValuesOfCategory.Add(_lChartValue);
                                }
                                // The month bounds are both at midnight: for February 2024, sDate
                                // is 1 Feb and eDate is 29 Feb.
                                DateTime sDate = new DateTime(year, month, 1);
                                DateTime eDate = new DateTime(year, month, DateTime.DaysInMonth(xValue.Year, month));
                                // Bookings without a category are skipped through the
                                // null-conditional ID comparison.
                                foreach (var booking in Basis4Calculation.FindAll(B => B.Category?.ID == cat.ID && B.Date >= sDate && B.Date <= eDate))
                                {
                                    if (ProgramSetting.ConsiderOffsetBookings || !booking.IsOffsetBooking)
                                    {
                                        if (booking.Date <= CalculateUntil.Date && booking.Date >= CalculateFrom.Date)
                                        {
                                            AddValueBaseBooking(booking);
                                            if (booking.Kind == Booking.Revenue)
                                                _lChartValue.YValue += booking.Amount;
                                            else
                                                _lChartValue.Y2Value += booking.Amount;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    lChartValues.AddRange(ChartValuesOfCategory);
                }
                //Unterkategorien auf Hauptkategorien summieren
                if (SummarizeCategories)
                {
                    foreach (var mCategory in ProgramInfo.HierarchicalCategories)
                    {
                        // Collects the values of the selected children of this main category.
                        // Grandchild values found below are added into the first of these with the
                        // same date.
                        List<ChartValue> ChartValues4MainCategory = lChartValues.FindAll(CV => ((Category)CV.Data).Parent == mCategory);
                        foreach (var sCategory in mCategory.Children)
                        {
                            // FindAll returns a new list, so removing entries from lChartValues
                            // inside this loop does not disturb the iteration.
                            foreach (ChartValue SubCategoryChartValue in lChartValues.FindAll(CV => ((Category)CV.Data).Parent == sCategory))
                            {
                                var _cCV = ChartValues4MainCategory.Find(V => ((DateTime)V.XValue).Equals((DateTime)SubCategoryChartValue.XValue));
                                if (_cCV != null)
                                {
                                    _cCV.Y2Value += SubCategoryChartValue.Y2Value;
                                    _cCV.YValue += SubCategoryChartValue.YValue;
                                }
                                else
                                {
                                    // When there is no matching date, the sub-category value is
                                    // copied and relabelled as the main category. The copy is
                                    // added both to the lookup list and to the result list.
                                    _cCV = new ChartValue(SubCategoryChartValue) { Data = mCategory, Tag = mCategory.ID, Name = mCategory.FullName };
                                    ChartValues4MainCategory.Add(_cCV);
                                    lChartValues.Add(_cCV);
                                }
                                // The original sub-category value is removed in both branches, so
                                // its amounts appear only once, inside the main-category value.
                                lChartValues.Remove(SubCategoryChartValue);
                            }

                        }
                    }
                }
                if (SelectedValueInterval == EValueInterval.Quarter)
                {
                    TimeSpan diff = CalculateUntil - CalculateFrom;
                    bool lCalcQrt = diff.TotalDays > 365;
                    foreach (var cat in lChartValues.GroupBy(CV => (Category)CV.Data))
                    {
                        // startInt begins at 0 for each category and grows by 4 for each Tag group
                        // passed to MergeToQuarter.
                        int startInt = 0;
                        if (!ChartValues.ContainsKey(cat.Key.FullName))
                            ChartValues.Add(cat.Key.FullName, new List<ChartValue>());
                        foreach (var chartValueField in cat.GroupBy(CV => CV.Tag))
                        {
                            // The merge input is keyed by the category's Name, but the result is
                            // stored in the series keyed by FullName.
                            ChartValues[cat.Key.FullName].AddRange(MergeToQuarter(new Dictionary<string, List<ChartValue>>() { { cat.Key.Name, chartValueField.ToList() } }, startInt, lCalcQrt)[cat.Key.Name]);
                            startInt = startInt + 4;
                        }
                    }
                }
                else
                {
                    foreach (var cat in lChartValues.GroupBy(CV => (Category)CV.Data))
                    {
                        if (!ChartValues.ContainsKey(cat.Key.FullName))
                            ChartValues.Add(cat.Key.FullName, new List<ChartValue>());
                        // Outside quarter mode, the monthly or yearly values go into their
                        // category's series unchanged.
                        ChartValues[cat.Key.FullName].AddRange(cat.ToList());
                    }
                }
                // Unlike CalculateBookings, each value gets a single tooltip that combines revenue
                // and expenditure on two lines.
                lChartValues.ForEach(CV => CV.ToolTipText = lng.GetValue("Global", "LabelRevenue", "Einnahmen") + ", " + Common.FormatCurrency(CV.YValue) + Environment.NewLine + lng.GetValue("Global", "LabelExpenditure", "Ausgaben") + ", " + Common.FormatCurrency(CV.Y2Value));
            }
            catch (Exception ex)
            {
                // Failures are rethrown as a new Exception naming this method, with the original
                // kept as the inner exception.
                throw new Exception("Function[CalculateCategories]", ex);
            }
        }
        #endregion CalculateCategories
    }
}
