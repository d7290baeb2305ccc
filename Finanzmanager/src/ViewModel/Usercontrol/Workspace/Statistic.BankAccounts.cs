/*
 * Builds running balance series for the statistics chart, one series per selected bank account and
 * user, and writes them into the shared ChartValues dictionary. The method reads the account tree
 * selection and walks the non-offset bookings of Basis4Calculation in date order. From them it
 * builds one closing-balance point per month or year, then fills empty periods with the carried
 * balance. Finally it keeps only the points inside the CalculateFrom–CalculateUntil range and, in
 * quarter mode, turns them into numbered quarter slots. It relies on TrvBankAccounts,
 * Basis4Calculation, CalculateFrom, CalculateUntil and SelectedValueInterval having been set
 * beforehand.
 */
using DevExpress.Xpf.Charts;
using Finanzmanager.Classes.Functions;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public partial class Statistic : WorkspaceBase
    {

        #region Methoden
        /// <summary>
        /// Rebuilds ChartValues on each call. Any exception is passed to CreateNewException
        /// together with the method name, and the result of that call is what gets thrown.
        /// </summary>
        private void CalculateBankAccounts()
        {
            try
            {
                // The dictionary is cleared only here, so the series of every user end up side by
                // side in ChartValues, keyed by series name.
                ChartValues.Clear();

                Dictionary<User, List<BankAccount>> selectedBankAccounts = new Dictionary<User, List<BankAccount>>();
                List<BankAccount> bankAccounts = IUContainer.Resolve<Main>().BankAccount.GetAll();

                // Each child of the tree's root is treated as a user node whose children are that
                // user's accounts. Its DataContext is cast to User, and a user appearing twice
                // would make the Add below throw.
                foreach (TreeItem item in TrvBankAccounts[0].Children)
                {
                    // The IDs collected from this user's account nodes decide which accounts of
                    // the full list belong to the user's selection.
                    List<int> IDs = GetTrvSelectedIds(item.Children, true);

                    selectedBankAccounts.Add((User)item.DataContext, new List<BankAccount>());
                    selectedBankAccounts.Last().Value.AddRange(bankAccounts.FindAll(BankAccount => IDs.Contains(BankAccount.ID)));
                    // -2 matches no account from GetAll; it marks the balance-account entry, which
                    // is added as the ProgramInfo.BalanceAccount object.
                    if (IDs.Contains(-2))
                        selectedBankAccounts.Last().Value.Add(ProgramInfo.BalanceAccount);
                }

                // With no user nodes nothing is computed and ChartValues stays empty.
                if (selectedBankAccounts.Keys.Count() > 0)
                {
                    foreach (User User in selectedBankAccounts.Keys)
                    {
                        // balances carries each account's closing balance from one period into the
                        // next, and receivedValues holds that account's period points.
                        Dictionary<BankAccount, decimal> balances = new Dictionary<BankAccount, decimal>();
                        Dictionary<BankAccount, List<ChartValue>> receivedValues = new Dictionary<BankAccount, List<ChartValue>>();

                        // Date order is required because each new period's point opens with the
                        // previous period's closing balance, so bookings must be applied
                        // chronologically.
                        foreach (Booking Booking in Basis4Calculation.Where(Booking => Booking.IsOffsetBooking == false).ToList().ToList().OrderBy(Booking => Booking.Date))
                        {
                            DateTime XValue = default;

                            // Bookings after CalculateUntil never affect a balance. Bookings
                            // before CalculateFrom still count, so the opening balances are right,
                            // and their points are dropped later by the range filter.
                            if (Booking.Date.Date > CalculateUntil.Date)
                                continue;

                            // Quarter mode also buckets by month, and quarters are formed only at
                            // output. Any other interval value leaves XValue at DateTime.MinValue.
                            if (SelectedValueInterval == EValueInterval.None || SelectedValueInterval == EValueInterval.Quarter)
                                XValue = new DateTime(Booking.Date.Year, Booking.Date.Month, 1);
                            else if (SelectedValueInterval == EValueInterval.Year)
                                XValue = new DateTime(Booking.Date.Year, 1, 1);

                            // The balance account takes every booking, whatever account it belongs
                            // to, starting from 0.
                            if (selectedBankAccounts[User].Contains(ProgramInfo.BalanceAccount))
                            {
                                if (!receivedValues.ContainsKey(ProgramInfo.BalanceAccount))
                                    receivedValues.Add(ProgramInfo.BalanceAccount, new List<ChartValue>());
                                if (!balances.ContainsKey(ProgramInfo.BalanceAccount))
                                    balances.Add(ProgramInfo.BalanceAccount, 0);

                                // Example: a January revenue of 100 and an expense of 30 leave the
                                // January point at 70. A February revenue of 50 creates a February
                                // point opening at 70, which ends at 120.
                                ChartValue ChartValue = receivedValues[ProgramInfo.BalanceAccount].Find(ChartValue => (DateTime)ChartValue.XValue == XValue);
                                if (ChartValue == null)
                                {
                                    ChartValue = new ChartValue
                                    {
                                        Tag = -2,
                                        XValue = XValue,
                                        X2Value = XValue,
                                        AxisXLabel = XValue,
                                        Data = ProgramInfo.BalanceAccount,
                                        YValue = balances[ProgramInfo.BalanceAccount],
                                        Name = ProgramInfo.BalanceAccount.Name + " (" + User.Name + ")"
                                    };
                                    receivedValues[ProgramInfo.BalanceAccount].Add(ChartValue);
                                }

                                if (Booking.IsOffsetBooking == false)
                                {
                                    AddValueBaseBooking(Booking);
                                    if (Booking.Kind == Booking.Revenue)
                                        ChartValue.YValue += Booking.Amount;
                                    else
                                        ChartValue.YValue -= Booking.Amount;
                                }

                                // Storing the closing balance makes the next period's new point
                                // open from it.
                                balances[ProgramInfo.BalanceAccount] = ChartValue.YValue;
                            }

                            // A booking with no account, or whose account isn't selected for this
                            // user, is skipped here. Otherwise it counts both toward the balance
                            // account and toward its own account.
                            if (Booking.BankAccount != null && selectedBankAccounts[User].Contains(Booking.BankAccount))
                            {
                                // Bookings dated before the account's start date are ignored. The
                                // account's first period opens at StartBalance instead of 0.
                                if ((Booking.Date.Date >= Booking.BankAccount.StartDate.Date))
                                {
                                    if (!receivedValues.ContainsKey(Booking.BankAccount))
                                        receivedValues.Add(Booking.BankAccount, new List<ChartValue>());
                                    if (!balances.ContainsKey(Booking.BankAccount))
                                        balances.Add(Booking.BankAccount, Booking.BankAccount.StartBalance);

                                    ChartValue ChartValue = receivedValues[Booking.BankAccount].Find(ChartValue => (DateTime)ChartValue.XValue == XValue);
                                    if (ChartValue == null)
                                    {
                                        ChartValue = new ChartValue
                                        {
                                            XValue = XValue,
                                            X2Value = XValue,
                                            AxisXLabel = XValue,
                                            Data = Booking.BankAccount,
                                            Tag = Booking.BankAccount.ID,
                                            YValue = balances[Booking.BankAccount],
                                            Name = Booking.BankAccount.Name + " (" + User.Name + ")"
                                        };
                                        receivedValues[Booking.BankAccount].Add(ChartValue);
                                    }

                                    // Same sign rule as for the balance account: revenue raises
                                    // the balance, every other kind lowers it.
                                    AddValueBaseBooking(Booking);
                                    if (Booking.Kind == Booking.Revenue)
                                        ChartValue.YValue += Booking.Amount;
                                    else
                                        ChartValue.YValue -= Booking.Amount;

                                    balances[Booking.BankAccount] = ChartValue.YValue;
                                }
                            }
                        }

                        // Gap filling: every month without bookings gets a point carrying the last
                        // known balance, so the series has no holes.
                        foreach (BankAccount BankAccount in receivedValues.Keys)
                        {
                            if (receivedValues[BankAccount].Count() > 0)
                            {
                                // Runs from the year of the earliest booking through December of
                                // CalculateUntil's year. Points after CalculateUntil's month are
                                // removed by the range filter. In Year mode all twelve months map
                                // to January 1, so after the first pass the repeats find the
                                // existing point.
                                for (int Year = Basis4Calculation.Min(Booking => Booking.Year); Year <= CalculateUntil.Year; Year++)
                                {
                                    for (byte Month = 1; Month <= 12; Month++)
                                    {
                                        DateTime XValue = default;

                                        if (SelectedValueInterval == EValueInterval.None || SelectedValueInterval == EValueInterval.Quarter)
                                            XValue = new DateTime(Year, Month, 1);
                                        else if (SelectedValueInterval == EValueInterval.Year)
                                            XValue = new DateTime(Year, 1, 1);

                                        // Before the first point in the list, the carry is reset.
                                        // Example: an account starting in March with StartBalance
                                        // 500 and its first booking in June gets 0 for January and
                                        // February, where no point is created, and 500 for March
                                        // to May.
                                        if (receivedValues[BankAccount].Count() <= 0 || Convert.ToDateTime(receivedValues[BankAccount].First().XValue) > XValue)
                                            balances[BankAccount] = new DateTime(BankAccount.StartDate.Year, BankAccount.StartDate.Month, 1) > XValue ? 0 : BankAccount.StartBalance;

                                        // An existing point supplies its closing balance as the
                                        // carry for the following periods.
                                        ChartValue ChartValue = receivedValues[BankAccount].Find(ChartValue => Convert.ToDateTime(ChartValue.XValue) == XValue);
                                        if (ChartValue == null)
                                        {
                                            // Periods before the account's start month are filled
                                            // only for accounts whose ID is zero or below.
                                            if (BankAccount.ID <= 0 || XValue.Year == BankAccount.StartDate.Year && XValue.Month >= BankAccount.StartDate.Month || XValue.Year > BankAccount.StartDate.Year)
                                            {
                                                ChartValue = new ChartValue
                                                {
                                                    XValue = XValue,
                                                    X2Value = XValue,
                                                    Data = BankAccount,
                                                    AxisXLabel = XValue,
                                                    Tag = BankAccount.ID,
                                                    YValue = balances[BankAccount],
                                                    Name = BankAccount.Name + " (" + User.Name + ")"
                                                };
                                                // The filled point goes into the account's list
                                                // through InsertBankAccountChartValue rather than a
                                                // plain Add.
                                                InsertBankAccountChartValue(ChartValue, receivedValues[BankAccount]);
                                            }
                                        }
                                        else
                                            balances[BankAccount] = ChartValue.YValue;
                                    }
                                }
                            }
                        }

                        foreach (BankAccount BankAccount in receivedValues.Keys)
                        {
                            if (receivedValues[BankAccount].Count() > 0)
                            {
                                // The key is the series name "Account (User)", so two accounts of
                                // the same name for one user end up merged into one series.
                                string Key = receivedValues[BankAccount].First().Name;
                                if (!ChartValues.ContainsKey(Key))
                                    ChartValues.Add(Key, new List<ChartValue>());
                                var BalancesStart = new DateTime(CalculateFrom.Year,CalculateFrom.Month, 1);
                                // Using the last day of CalculateUntil's month keeps whole months
                                // at both ends of the range.
                                var BalancesEnd = new DateTime(CalculateUntil.Year, CalculateUntil.Month, DateTime.DaysInMonth(CalculateUntil.Year,CalculateUntil.Month));
                                // Example: from 2020 until 2022 gives 8.
                                int TimelineMaxValue = (CalculateUntil.Year - CalculateFrom.Year) * 4;
                                foreach (var BankAccountChartValue in receivedValues[BankAccount].GroupBy((chartvalue) => chartvalue.XValue))
                                {
                                    // Despite its name, this list holds the group's in-range
                                    // points in every interval mode.
                                    var Quarter = new List<ChartValue>(BankAccountChartValue.ToList().FindAll(ChartValue => Convert.ToDateTime(ChartValue.XValue) >= BalancesStart && Convert.ToDateTime(ChartValue.XValue) <= BalancesEnd));
                                    // TimelineMaxValue minus this value equals (group year −
                                    // CalculateFrom year) × 4. Example, from 2020 until 2022: an
                                    // April 2021 point gets 8 − 4 + 2 = 6, and January 2020 gets
                                    // 1. The months of one quarter share a slot number.
                                    int maxValueTimeline = (CalculateUntil.Year - Convert.ToDateTime(BankAccountChartValue.Key).Year) * 4;
                                    if (SelectedValueInterval == EValueInterval.Quarter)
                                    {
                                        List<ChartValue> ChartValuesInQuarter = new List<ChartValue> { null, null, null, null };
                                        foreach (var chartvalue in Quarter.OrderBy(chartvalue => chartvalue.XValue))
                                        {
                                            switch (Finanzmanager.Utilities.Common.GetQuarter(Convert.ToDateTime(chartvalue.XValue)))
                                            {
                                                case 1:
                                                    // The label is read from the date before XValue is
                                                    // replaced by the slot number. In the opposite
                                                    // order, Convert.ToDateTime would receive a number.
                                                    chartvalue.AxisXLabel = "Q1 " + Convert.ToDateTime(chartvalue.XValue).Year;
                                                    chartvalue.XValue = TimelineMaxValue - maxValueTimeline + 1;
                                                    ChartValuesInQuarter[0] = chartvalue;
                                                    continue;
                                                case 2:
                                                    chartvalue.AxisXLabel = "Q2 " + Convert.ToDateTime(chartvalue.XValue).Year;
                                                    chartvalue.XValue = TimelineMaxValue - maxValueTimeline + 2;
                                                    ChartValuesInQuarter[1] = chartvalue;
                                                    continue;
                                                case 3:
                                                    chartvalue.AxisXLabel = "Q3 " + Convert.ToDateTime(chartvalue.XValue).Year;
                                                    chartvalue.XValue = TimelineMaxValue - maxValueTimeline + 3;
                                                    ChartValuesInQuarter[2] = chartvalue;
                                                    continue;
                                                case 4:
                                                    chartvalue.AxisXLabel = "Q4 " + Convert.ToDateTime(chartvalue.XValue).Year;
                                                    chartvalue.XValue = TimelineMaxValue - maxValueTimeline + 4;
                                                    ChartValuesInQuarter[3] = chartvalue;
                                                    continue;
                                            }
                                        }
                                        // Slots that no point filled stay null and are left out.
                                        ChartValues[Key].AddRange(ChartValuesInQuarter.FindAll(chartvalue => chartvalue != null));
                                    }
                                    else if (SelectedValueInterval == EValueInterval.Year)
                                    {                                       
                                        // Sorting descending and taking Last yields the earliest
                                        // point in the group.
                                        ChartValue ChartValue = Quarter.Count > 0 ? Quarter.OrderByDescending(ChartValue => ChartValue.XValue).Last() : null;
                                        if (ChartValue != null)
                                            ChartValues[Key].Add(ChartValue);
                                    }
                                    else if (SelectedValueInterval == EValueInterval.None)
                                        ChartValues[Key].AddRange(Quarter);
                                }
                            }
                        }

                        // The quarter axis expects numeric X values, so every quarter point's slot
                        // number is converted to double; month and year points keep their dates for
                        // the date axes. ChartValues is cleared only once at the start, so this runs
                        // over the series of all users handled so far.
                        if (SelectedValueInterval == EValueInterval.Quarter)
                            foreach (string BankAccountKey in ChartValues.Keys)
                            {
                                ChartValues[BankAccountKey].ForEach(ChartValue =>
                                {
                                    ChartValue.XValue = Convert.ToDouble(ChartValue.XValue);
                                });
                            }
                    }
                }
            }
            catch (Exception ex)
            {
                // The method name is passed along so the thrown exception identifies where the
                // failure happened.
                throw Finanzmanager.Classes.Functions.Common.CreateNewException("Sub [CalculateBankAccounts]", ex);
            }
        }
        #endregion
    }
}
