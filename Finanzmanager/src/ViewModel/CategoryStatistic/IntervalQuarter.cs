/*
 * Computes one category's figures for a selected quarter. The base class calls Calculate whenever
 * its booking lists are replaced or change. Calculate resets every value, filters out skipped
 * bookings by ID, then sums the total, the largest booking and the totals of the selected, next
 * and previous quarter. The quarter is held as a number-and-year pair and turned into a date range
 * on each run. Setting SelectedQuarter only raises notifications, so figures for a new quarter
 * appear after the next recalculation.
 */
using System;
using System.Linq;
using System.ComponentModel;
using Finanzmanager.Model;
using Finanzmanager.CustomTypes;
using System.Collections.Generic;
using DataAnnotations = System.ComponentModel.DataAnnotations;

namespace Finanzmanager.ViewModel.CategoryStatistic
{
    /// <summary>
    /// Statistics for one category where the selected quarter is compared with the quarters before
    /// and after it.
    /// </summary>
    public class IntervalQuarter : IntervalBase
    {
        #region Private Properties

        /// <summary>
        /// Key is the quarter number (1 to 4) and Value is the year, as used by the date
        /// construction in Calculate.
        /// </summary>
        private KeyValuePair<int, int> _SelectedQuarter;
        private decimal _TotalPreviousQuarter;
        private decimal _TotalNextQuarter;
        private decimal _TotalCurrentQuarter;
        private decimal _DiffAmountNextQuarter;
        private decimal _DiffAmountPrevoiusQuarter;

        #endregion Private Properties

        #region Constructor

        /// <summary>
        /// The base constructor assigns the booking lists first, which runs Calculate while
        /// SelectedQuarter still holds its default pair of zeros. The date construction then throws
        /// into the empty catch, so all quarter figures stay zero until Calculate runs again after
        /// this constructor.
        /// </summary>
        public IntervalQuarter(Model.Category Category, Dictionary<string, string> lngDict, string ValuesKind, DateTime StartDate, DateTime EndDate, KeyValuePair<int, int> SelectedQuarter)
            : base(Category, lngDict, ValuesKind, StartDate, EndDate)
        {
            this.SelectedQuarter = SelectedQuarter;
        }

        #endregion Constructor

        #region Other Properties

        #region Category

        #region Values

        [ReadOnly(true)]
        [Position(3, 1, 3)]
        [Category("CategoryCompareYears")]
        [DisplayName("TotalPreviousQuarter")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalPreviousQuarter
        {
            get { return _TotalPreviousQuarter; }
            set { _TotalPreviousQuarter = value; OnPropertyChanged("TotalPreviousQuarter"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 3)]
        [Category("CategoryCompareYears")]
        [DisplayName("TotalNextQuarter")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalNextQuarter
        {
            get { return _TotalNextQuarter; }
            set { _TotalNextQuarter = value; OnPropertyChanged("TotalNextQuarter"); }
        }

        [ReadOnly(true)]
        [Position(2, 1, 3)]
        [Category("CategoryCompareYears")]
        [DisplayName("DiffAmountNextQuarter")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal DiffAmountNextQuarter
        {
            get { return _DiffAmountNextQuarter; }
            set { _DiffAmountNextQuarter = value; OnPropertyChanged("DiffAmountNextQuarter"); }
        }

        [ReadOnly(true)]
        [Position(4, 1, 3)]
        [Category("CategoryCompareYears")]
        [DisplayName("DiffAmountPrevoiusQuarter")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal DiffAmountPrevoiusQuarter
        {
            get { return _DiffAmountPrevoiusQuarter; }
            set { _DiffAmountPrevoiusQuarter = value; OnPropertyChanged("DiffAmountPrevoiusQuarter"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategorySelectedQuarter")]
        [DisplayName("TotalCurrentQuarter")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalCurrentQuarter
        {
            get { return _TotalCurrentQuarter; }
            set { _TotalCurrentQuarter = value; OnPropertyChanged("TotalCurrentQuarter"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategorySelectedQuarter")]
        [DisplayName("PropertyFocusedDate")]
        public string SelectedQuarterFormatted
        {
            // Formatted as quarter then year, for example "2. 2024".
            get { return string.Format("{0}. {1}", SelectedQuarter.Key, SelectedQuarter.Value); }
        }

        #endregion Values

        [Browsable(false)]
        public KeyValuePair<int, int> SelectedQuarter
        {
            get { return _SelectedQuarter; }
            // SelectedQuarterFormatted is derived from this value, so its notification is raised
            // too; neither notification recomputes the totals.
            set { _SelectedQuarter = value; OnPropertyChanged("SelectedQuarter"); OnPropertyChanged("SelectedQuarterFormatted"); }
        }

        #endregion Category

        #endregion Other Properties

        #region Methods

        #region Public Methods

        public override void Calculate()
        {
            try
            {
                // Every value is cleared first because Calculate runs again on each collection
                // change, and the loops below only add to the stored figures.
                Total = 0;
                Maximum = 0;
                DateOfMaxValue = default(DateTime);
                TotalPreviousQuarter = 0;
                TotalNextQuarter = 0;
                DiffAmountNextQuarter = 0;
                DiffAmountPrevoiusQuarter = 0;
                TotalCurrentQuarter = 0;

                // Quarter 2 gives months 4 to 6 (2*3-2 to 2*3); a key outside 1 to 4 throws, and
                // the empty catch below then leaves the totals at zero.
                DateTime FirstMonthOfSelectedQuarter = new DateTime(SelectedQuarter.Value, SelectedQuarter.Key * 3 - 2, 1);
                DateTime LastMonthOfSelectedQuarter = new DateTime(SelectedQuarter.Value, SelectedQuarter.Key * 3,
                                                                    DateTime.DaysInMonth(SelectedQuarter.Value, SelectedQuarter.Key * 3));
                var IncludedBookings = new Finanzmanager.CustomTypes.List<Booking>(false, ",");

                foreach (Booking Booking in this.Bookings)
                {
                    // The skip list is copied with ToList for each booking and searched by ID, so
                    // a skipped entry that is a different object with the same ID still removes
                    // the booking.
                    if (this.SkippedBookings.ToList().Find(lSkippedBooking => lSkippedBooking.ID == Booking.ID) == null)
                    {
                        IncludedBookings.Add(Booking);
                    }
                }

                foreach (Booking item in IncludedBookings)
                {
                    // Only bookings whose Kind equals ValuesKind add to Total, while PerBooking
                    // later divides this filtered sum by the count of non-skipped bookings of any
                    // kind.
                    Total += this.ValuesKind == item.Kind ? item.AmountWithSign : 0;
                    // For expenditures with amounts -20 and -50, Maximum goes from 0 to -20 and
                    // then to -50; the comparison includes equality, so on ties the later
                    // booking's date is kept.
                    if ((this.ValuesKind == Booking.Expenditure && Maximum >= item.AmountWithSign) ||
                        (this.ValuesKind == Booking.Revenue && Maximum <= item.AmountWithSign))
                    {
                        Maximum = item.AmountWithSign;
                        DateOfMaxValue = item.Date;
                    }

                    // The full date is compared, so only bookings of the selected quarter and its
                    // direct neighbours are counted.
                    if (item.Date >= FirstMonthOfSelectedQuarter && item.Date < FirstMonthOfSelectedQuarter.AddMonths(3))
                    {
                        // Unlike Total, the three quarter totals add every included booking
                        // regardless of Kind.
                        TotalCurrentQuarter = TotalCurrentQuarter + item.AmountWithSign;
                    }
                    else if (item.Date >= FirstMonthOfSelectedQuarter.AddMonths(3) && item.Date < FirstMonthOfSelectedQuarter.AddMonths(6))
                    {
                        // For quarter 4 of 2024 the start is 1 October, so the next range runs
                        // from 1 January to 1 April 2025, and AddMonths carries the year over.
                        TotalNextQuarter = TotalNextQuarter + item.AmountWithSign;
                    }
                    else if (item.Date >= FirstMonthOfSelectedQuarter.AddMonths(-3) && item.Date < FirstMonthOfSelectedQuarter)
                    {
                        // The ranges are half-open at midnight on the first day of a month, so a
                        // booking with a time on the last day of a quarter still falls into that
                        // quarter.
                        TotalPreviousQuarter = TotalPreviousQuarter + item.AmountWithSign;
                    }
                }

                // BookingCount leaves out skipped bookings, and it is checked here so an empty
                // period gives zero instead of dividing by zero.
                PerBooking = (BookingCount > 0 ? Math.Round(Total / BookingCount, 2) : 0);
                // As in the monthly view, expenditures are summed with their negative sign, so a
                // positive difference means more revenue or less spending in the selected quarter,
                // and an empty neighbouring quarter gives 0.
                DiffAmountNextQuarter = TotalNextQuarter == 0 ? 0 : TotalCurrentQuarter - TotalNextQuarter;
                // Both differences use the totals from the same pass over the included bookings;
                // for example a current total of -300 and a previous total of -200 give -100,
                // meaning more spending this quarter.
                DiffAmountPrevoiusQuarter = TotalPreviousQuarter == 0 ? 0 : TotalCurrentQuarter - TotalPreviousQuarter;
            }
            catch (Exception) { }
        }

        #endregion Public Methods

        #endregion Methods
    }
}
