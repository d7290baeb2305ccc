/*
 * Turns property changes and repository updates into worker jobs of different scope, and builds
 * the filtered booking list behind the statistic. Each event handler picks a job for
 * ExecuteWorker: a chart redraw, a recalculation, a tree rebuild, a new booking basis or all of
 * them. Events are ignored while the workspace lacks focus or the application is starting.
 * GetBookingBasis loads every booking from the resolved Main and narrows it by time range, user,
 * category, tag and bank account, using the IDs selected in the tree views. Two helpers insert
 * chart values in date order and test whether a month lies within a range.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Charts;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Printing;
using Finanzmanager.Contracts;
using Finanzmanager.Controller;
using Finanzmanager.CustomTypes;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.ViewModel.CategoryStatistic;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using static Finanzmanager.Classes.Functions.Common;
using Window = DevExpress.Xpf.Core.ThemedWindow;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    using System.Collections.Generic;
    using EventArgs = System.EventArgs;
    public partial class Statistic : WorkspaceBase
    {
        #region METHODS

        #region Helper

        /// <summary>
        /// Inserts ChartValue in front of the first element whose XValue, read as a date, is later,
        /// and appends it when none is later. A sorted list stays sorted, and an equal date goes
        /// after the existing entries: inserting February into January, March gives January,
        /// February, March. The list passed in is changed and returned.
        /// </summary>
        private List<ChartValue> InsertBankAccountChartValue(ChartValue ChartValue, List<ChartValue> ChartValues)
        {
            for (int i = 0; i < ChartValues.Count; i++)
            {
                if (Convert.ToDateTime(ChartValues[i].XValue) > Convert.ToDateTime(ChartValue.XValue))
                {
                    if (i < 0)
                        i = 0;
                    ChartValues.Insert(i, ChartValue);

                    return ChartValues;
                }
            }
            ChartValues.Add(ChartValue);
            return ChartValues;
        }

        #endregion

        #region FINAL

        /// <summary>
        /// Chooses the cheapest job for the changed property. Switching between Column and
        /// StackedColumn needs a recalculation, while any other chart type change only redraws, so
        /// _PreviousSelectedChartType must hold the earlier type. The listed display-only
        /// properties trigger nothing. Any property not named here falls to default and rebuilds
        /// the booking basis.
        /// </summary>
        private void Statistic_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (!HasFocus) return;
            if (e == null) return;

            switch (e.PropertyName)
            {
                case nameof(SelectedChartType):
                case nameof(Properties.Settings.Default.DoNotShowValueLabelsForZeroValues):
                    if ((SelectedChartType == "Column" && _PreviousSelectedChartType == "StackedColumn")
                        || (SelectedChartType == "StackedColumn" && _PreviousSelectedChartType == "Column"))
                    { ExecuteWorker(EWorkerJob.Calculate); return; }

                    ExecuteWorker(EWorkerJob.DrawChart);
                    break;
                case nameof(SelectedYAxisValueType):
                case nameof(SelectedValueInterval):
                case nameof(ExpendituresAsNegativeValues):
                    ExecuteWorker(EWorkerJob.Calculate);
                    break;
                case nameof(SelectedYAxisValueGroup):

                    ExecuteWorker(EWorkerJob.CreateBankAccountTreeView);
                    break;
                case nameof(ShowCategoryDetailsView):
                case nameof(Chart):
                case nameof(ShowChartLegend):
                case nameof(ShowChartValueLabels):
                case nameof(CategoryStatisticSummary):
                case nameof(ViewBaseBookings):
                    break;

                default:
                    ExecuteWorker(EWorkerJob.BookingBasis);
                    break;
            }
        }

        /// <summary>
        /// A repository change reruns every job, but only while this workspace has focus and
        /// startup is over.
        /// </summary>
        private void RepositoryUpdated(object o, EventArgs e)
        {
            if (!HasFocus) return;
            if (ProgramInfo.IsApplicationOnStartup) return;

            ExecuteWorker(EWorkerJob.DoAll);
        }

        /// <summary>
        /// Defers Initialize until startup ends. The first check returns while startup is still
        /// running, so reaching the unsubscribe means the flag has turned false. Unsubscribing
        /// first makes Initialize run once.
        /// </summary>
        private void ProgramInfos_PropertyChanged(object s, PropertyChangedEventArgs e)
        {
            if (ProgramInfo.IsApplicationOnStartup) return;

            if (e.PropertyName == nameof(ProgramInfo.IsApplicationOnStartup))
            {
                ProgramInfo.PropertyChanged -= ProgramInfos_PropertyChanged;

                Initialize();
            }
        }
        private List<Booking> GetBookingBasis()
        {
            try
            {
                List<Booking> Bookings = null;
                // Only the bank account tree is read with the flag set to true.
                List<int> SelectedUserIDs = GetTrvSelectedIds(TrvUsers, false);
                List<int> SelectedTagIDs = GetTrvSelectedIds(TrvTags, false);
                List<int> SelectedCategoryIDs = GetTrvSelectedIds(TrvCategories, false);
                List<int> SelectedBankAccountIDs = GetTrvSelectedIds(TrvBankAccounts, true);
                #region Nach der Buchungsart selektieren
                Bookings = IUContainer.Resolve<Main>().Booking.GetAll(false);

                #endregion

                #region Zeitfilter

                DateTime TimeRangeFrom = CalculateFrom;
                DateTime TimeRangeUntil = CalculateUntil;

                // Widens the range to whole periods. For Year, a range from mid-February to
                // mid-May becomes 1 January to 31 December of those years. Quarter uses the start
                // and end of the quarters concerned, and Month keeps the range as it is.
                switch (SelectedValueInterval)
                {
                    case EValueInterval.Month:   //Monat
                        TimeRangeFrom = CalculateFrom;
                        TimeRangeUntil = CalculateUntil;
                        break;
                    case EValueInterval.Quarter:   //Quartal
                        TimeRangeFrom = GetQuarterStart(TimeRangeFrom);
                        TimeRangeUntil = GetQuarterEnd(TimeRangeUntil);
                        break;
                    case EValueInterval.Year:   //Jahr
                        TimeRangeFrom = new DateTime(CalculateFrom.Year, 1, 1);
                        TimeRangeUntil = new DateTime(CalculateUntil.Year, 12, 31);
                        break;

                    default:
                        break;
                }

                // Balances build on every earlier booking, so the start moves back to the earliest
                // date DateTime allows.
                if (SelectedYAxisValueGroup == VG_BANK_ACCOUNT_BALANCES)
                { // Kontostände
                    TimeRangeFrom = new DateTime(1, 1, 1);
                }

                // Only the date parts are compared, so the time of day is ignored and both bounds
                // are inclusive.
                Bookings = Bookings.FindAll(lBooking =>
     lBooking.Date.Date >= TimeRangeFrom.Date && lBooking.Date.Date <= TimeRangeUntil.Date
 );
                #endregion

                #region Benutzer
                // Bookings without a user are dropped too, so an empty user selection leaves
                // nothing.
                Bookings = Bookings.FindAll(lBooking =>
    lBooking.User != null && SelectedUserIDs.Contains(Convert.ToInt32(lBooking.User.ID)));
                #endregion

                #region Aufgesplittete Buchungen raus nehmen
                // Each split booking is replaced by the bookings ToBookings makes from it. The
                // parts are added after the time and user filters, so only the category, tag and
                // account filters below apply to them. FindAll returns a separate list, so
                // Bookings can grow inside the loop.
                var SplitedBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
                foreach (var splitBooking in SplitedBookings)
                {
                    Bookings.AddRange(Classes.Functions.Converter.SplitBookingToBookings.ToBookings(splitBooking));
                }
                SplitedBookings.ForEach(lBooking =>
                {
                    Bookings.Remove(lBooking);
                });
                #endregion

                #region Kategorie 
                // For balances the category and tag filters are skipped, so bookings of every
                // category count.
                if (SelectedYAxisValueGroup != VG_BANK_ACCOUNT_BALANCES)
                {
                    Bookings = Bookings.FindAll(lBooking =>
    SelectedCategoryIDs.Contains(Convert.ToInt32(lBooking.Category.ID)));

                    #region Tags
                    // Tags filter only when at least one tag is selected. A booking is then kept
                    // if any of its tags is selected.
                    if (SelectedTagIDs.Count > 0)
                    {
                        Bookings = Bookings.FindAll(lBooking =>
                        {
                            if (lBooking.Tags == null) return false;
                            if (lBooking.Tags.Count <= 0) return false;
                            var sChain = lBooking.Tags.FirstOrDefault(lTag =>
                            SelectedTagIDs.Contains(lTag.ID));
                            if (sChain == null) return false;
                            return true;

                        });
                    }
                    #endregion
                }
                #endregion

                #region BankAccount
                // ID -2 admits every booking, and ID -3 admits bookings that have no bank account.
                // Otherwise the booking's account ID must be selected.
                Bookings = Bookings.FindAll(lBooking =>
                {
                    if (lBooking.BankAccount == null &&
                        SelectedBankAccountIDs.Contains(-3))
                        return true;

                    if (SelectedBankAccountIDs.Contains(-2))
                        return true;

                    if (lBooking.BankAccount != null &&
                        SelectedBankAccountIDs.Contains(lBooking.BankAccount.ID))
                    {
                        return true;
                    }
                    return false;

                });
                #endregion
                return Bookings;
            }
            catch (Exception ex)
            {
                // Any failure is rethrown wrapped with this label.
                throw CreateNewException("Sub [ReadAllBookings]", ex);
            }
        }
        /// <summary>
        /// Checks that the first day of the given month and year lies between the first day of the
        /// From month and the first day of the Until month, both inclusive. With From in March and
        /// Until in June of that year, month 6 passes and month 7 fails. A Year that int.Parse
        /// cannot read throws.
        /// </summary>
        private bool IsMonthOk(byte Month, String Year, DateTime TimeRangeFrom, DateTime TimeRangeUntil)
        {
            DateTime FromDate;
            DateTime UntilDate;
            byte AddMonth;
            bool IsMonthOk;

            FromDate = new DateTime(TimeRangeUntil.Year, TimeRangeUntil.Month, 1);
            UntilDate = new DateTime(TimeRangeFrom.Year, TimeRangeFrom.Month, 1);
            AddMonth = Month;
            if (new DateTime(int.Parse(Year), AddMonth, 1) <= FromDate && new DateTime(int.Parse(Year), AddMonth, 1) >= UntilDate)
            {
                IsMonthOk = true;
            }
            else
            {
                IsMonthOk = false;
            }
            return IsMonthOk;
        }
        #endregion

        #endregion

    }
}
