/*
 * Computes month-oriented statistics for one category. Calculate, run by the base class whenever
 * Bookings or SkippedBookings change, drops skipped bookings by ID and sums the rest into overall,
 * focused-month, previous-month and next-month totals, then derives averages and differences from
 * them. FocusedDate picks the month being compared. StartDate and EndDate give the calendar span
 * behind MonthlyAverage, while AverageMonthlyBookings divides by the number of months that
 * actually contain bookings. Every result is stored through a setter, so each assignment raises
 * PropertyChanged, including the intermediate ones while the totals accumulate.
 */
using System;
using System.Linq;
using System.ComponentModel;
using CA = Finanzmanager.Classes.Functions.Common;
using Booking = Finanzmanager.Model.Booking;
using System.Collections.Generic;
using Finanzmanager.CustomTypes;
using DataAnnotations = System.ComponentModel.DataAnnotations;

namespace Finanzmanager.ViewModel.CategoryStatistic
{
    public class IntervalMonth : IntervalBase
    {
        #region Private Properties

        /// <summary>
        /// Only the year and month of this date are used by Calculate.
        /// </summary>
        private DateTime _FocusedDate;
        private decimal _DiffAmtPrvMth;
        private decimal _DiffPrcPrvMth;
        private decimal _DiffAmtNxtMth;
        private decimal _DiffPrcNxtMth;
        private decimal _AmtAvCurMth;
        private decimal _PrcAvCurMth;
        private decimal _TotalCurrentMonth;
        private decimal _TotalPreviousMonth;
        private decimal _TotalNextMonth;
        private decimal _MonthlyAverage;
        private decimal _AverageMonthlyBookings;

        #endregion Private Properties

        #region Constructor

        /// <summary>
        /// The base constructor has already run Calculate before FocusedDate is assigned here, and
        /// assigning it does not recalculate. The month comparisons reflect it only after the next
        /// collection change or an explicit Calculate call.
        /// </summary>
        public IntervalMonth(Model.Category Category, Dictionary<string, string> lngDict, string ValuesKind, DateTime StartDate, DateTime EndDate, DateTime SelectedDate)
            : base(Category, lngDict, ValuesKind, StartDate, EndDate)
        {
            this.FocusedDate = SelectedDate;
        }
        #endregion Constructor

        #region Other Properties

        #region Category

        #region Values

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyMonthlyAverage")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal MonthlyAverage
        {
            get { return _MonthlyAverage; }
            set { _MonthlyAverage = value; OnPropertyChanged("MonthlyAverage"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyAverageMonthlyBookings")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal AverageMonthlyBookings
        {
            get { return _AverageMonthlyBookings; }
            set { _AverageMonthlyBookings = value; OnPropertyChanged("AverageMonthlyBookings"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategorySelectedMonth")]
        [DisplayName("PropertyTotalCurrentMonth")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalCurrentMonth
        {
            get { return _TotalCurrentMonth; }
            set { _TotalCurrentMonth = value; OnPropertyChanged("TotalCurrentMonth"); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 2)]
        [Category("CategorySelectedMonth")]
        [DisplayName("PropertyFocusedDate")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Text)]
        public string SelectedMonth
        {
            // Full month name followed by the four-digit year, both formatted with the current
            // culture.
            get { return string.Format("{0:MMMM}", _FocusedDate) + " " + string.Format("{0:yyyy}", _FocusedDate); }
        }

        [ReadOnly(true)]
        [Position(1, 1, 3)]
        [Category("CategoryCompareMonths")]
        [DisplayName("PropertyTotalPreviousMonth")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalPreviousMonth
        {
            get { return _TotalPreviousMonth; }
            set { _TotalPreviousMonth = value; OnPropertyChanged("TotalPreviousMonth"); }
        }

        [ReadOnly(true)]
        [Position(2, 1, 3)]
        [Category("CategoryCompareMonths")]
        [DisplayName("PropertyDiffAmtPrvMth")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal DiffAmtPrvMth
        {
            get { return _DiffAmtPrvMth; }
            set { _DiffAmtPrvMth = value; OnPropertyChanged("DiffAmtPrvMth"); }
        }

        [ReadOnly(true)]
        [Position(3, 1, 3)]
        [Category("CategoryCompareMonths")]
        [DisplayName("PropertyTotalNextMonth")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal TotalNextMonth
        {
            get { return _TotalNextMonth; }
            set { _TotalNextMonth = value; OnPropertyChanged("TotalNextMonth"); }
        }

        [ReadOnly(true)]
        [Position(4, 1, 3)]
        [Category("CategoryCompareMonths")]
        [DisplayName("PropertyDiffAmtNxtMth")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal DiffAmtNxtMth
        {
            get { return _DiffAmtNxtMth; }
            set { _DiffAmtNxtMth = value; OnPropertyChanged("DiffAmtNxtMth"); }
        }

        #endregion Values

        [Browsable(false)]
        public DateTime FocusedDate
        {
            get { return _FocusedDate; }
            set { _FocusedDate = value; OnPropertyChanged("FocusedDate"); }
        }

        [Browsable(false)]
        public double ConsideredMonths
        {
            get
            {
                // Counts whole months from StartDate to EndDate, adds the leftover days as a
                // fraction of EndDate's month, then rounds up. Example: 15 January to 20 March
                // gives 2 months plus 5 days; 5/31 ≈ 0.16, so ceiling(2.16) = 3. Ending on 10
                // March gives −5 days, 1.84, so 2. Equal dates give 0.
                int iElapsedMonths = ((EndDate.Year - StartDate.Year) * 12) + EndDate.Month - StartDate.Month;
                TimeSpan iRemainder = EndDate - StartDate.AddMonths(iElapsedMonths);
                double iRemainderMonths = (double)iRemainder.Days / (double)DateTime.DaysInMonth(EndDate.Year, EndDate.Month);
                return Math.Ceiling(iElapsedMonths + iRemainderMonths);
            }
        }

        [Browsable(false)]
        public int BookingMonthsCount
        {
            // Skipped bookings are matched by ID here, as in Calculate, while BookingCount uses
            // Contains. Example: bookings on 3 March, 28 March and 2 May of one year give 2.
            get
            {
                // Distinct year and month pairs that contain bookings; skipped bookings are
                // left out.
                var BookingMonths = Bookings.Where(b => this.SkippedBookings.ToList().Find(lSkippedBooking => lSkippedBooking.ID == b.ID) == null)
                                       .GroupBy(b => new { b.Date.Year, b.Date.Month })
                                       .OrderBy(g => g.Key.Year).ThenBy(g => g.Key.Month)
                                       .ToList();

                if (BookingMonths != null)
                    return BookingMonths.Count;
                else
                    return 1;

            }
        }

        /// <summary>
        /// AmtAvCurMth and PrcAvCurMth compare the focused month with MonthlyAverage, and
        /// DiffPrcPrvMth and DiffPrcNxtMth hold the percentage differences to the neighbouring
        /// months. Browsable(false) hides all four from property grids.
        /// </summary>
        [Category("CategoryCompareMonths")]
        [DisplayName("")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        [Browsable(false)]
        public decimal AmtAvCurMth
        {
            get { return _AmtAvCurMth; }
            set { _AmtAvCurMth = value; OnPropertyChanged("AmtAvCurMth"); }
        }

        [Category("CategoryCompareMonths")]
        [DisplayName("")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        [Browsable(false)]
        public decimal DiffPrcPrvMth
        {
            get { return _DiffPrcPrvMth; }
            set { _DiffPrcPrvMth = value; OnPropertyChanged("DiffPrcPrvMth"); }
        }

        [Category("CategoryCompareMonths")]
        [DisplayName("")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        [Browsable(false)]
        public decimal PrcAvCurMth
        {
            get { return _PrcAvCurMth; }
            set { _PrcAvCurMth = value; OnPropertyChanged("PrcAvCurMth"); }
        }

        [Category("CategoryCompareMonths")]
        [DisplayName("")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        [Browsable(false)]
        public decimal DiffPrcNxtMth
        {
            get { return _DiffPrcNxtMth; }
            set { _DiffPrcNxtMth = value; OnPropertyChanged("DiffPrcNxtMth"); }
        }

        #endregion Category

        #endregion Other Properties

        #region Methods

        #region Public Methods

        public override void Calculate()
        {
            try
            {
                // Totals and the maximum are reset before accumulating. AmtAvCurMth and
                // PrcAvCurMth are not reset here; only the else branch below zeroes the derived
                // values.
                TotalPreviousMonth = 0;
                TotalCurrentMonth = 0;
                TotalNextMonth = 0;
                Total = 0;
                Maximum = 0;
                DateOfMaxValue = default(DateTime);
                // Collects the included bookings once, so that the previous-month and next-month
                // searches below reuse the same filtered set.
                var IncludedBookings = new Finanzmanager.CustomTypes.List<Booking>(false, ",");

                foreach (Booking Booking in this.Bookings)
                {
                    // A booking is left out when any entry of SkippedBookings has the same ID,
                    // even if that entry is a different object.
                    if (this.SkippedBookings.ToList().Find(lSkippedBooking => lSkippedBooking.ID == Booking.ID) == null)
                    {
                        IncludedBookings.Add(Booking);
                    }
                }

                foreach (Booking item in IncludedBookings)
                {
                    // Only bookings whose Kind equals ValuesKind add to Total. The maximum check
                    // and the month totals take every included booking, whatever its Kind.
                    Total += this.ValuesKind == item.Kind ? item.AmountWithSign : 0;
                    // Expenditures carry a negative sign, so the lowest signed value is the
                    // largest expense; revenues take the highest value. Maximum is reset
                    // before the loop.
                    if ((this.ValuesKind == Booking.Expenditure && Maximum >= item.AmountWithSign) ||
                        (this.ValuesKind == Booking.Revenue && Maximum <= item.AmountWithSign))
                    {
                        // Example for expenditures: signed amounts −20, −50, −30 leave Maximum at
                        // −50 with that booking's date. Because of >=, an equal amount later in
                        // Bookings moves DateOfMaxValue to that later booking.
                        Maximum = item.AmountWithSign;
                        DateOfMaxValue = item.Date;
                    }


                    // Only year and month are compared with FocusedDate, so any day within the
                    // focused month counts.
                    if (item.Year == FocusedDate.Year && item.Month == FocusedDate.Month)
                    {
                        TotalCurrentMonth = TotalCurrentMonth + item.AmountWithSign;
                    }
                }

                // The averages are skipped when there are no bookings, which avoids dividing by
                // zero; in that case the averages and comparisons are reset to zero.
                if (BookingCount > 0)
                {
                    // Example: a Total of −300 over 4 counted bookings gives −75.
                    PerBooking = Math.Round(Total / BookingCount, 2);
                    // Divided as double because ConsideredMonths is fractional before the ceiling;
                    // if the start and end dates are equal it is zero and one month is used
                    // instead.
                    MonthlyAverage = (decimal)Math.Round(Convert.ToDouble(Total) / (ConsideredMonths == 0 ? 1 : ConsideredMonths), 2);
                    // This divides by the months that contain bookings, not by the calendar span.
                    // A Total of −300 with bookings in 2 distinct months gives −150, while
                    // MonthlyAverage over a 3-month span gives −100.
                    AverageMonthlyBookings = BookingMonthsCount == 0 ? 0 : (decimal)Math.Round(Convert.ToDouble(Total) / BookingMonthsCount, 2);
                    // Comparisons run only when FocusedDate's short date text differs from this
                    // string, which is how default(DateTime) prints in a day.month.year format.
                    if (FocusedDate.ToShortDateString() != "01.01.0001")
                    {
                        // The arithmetic starts from the first of the month, and AddMonths rolls
                        // the year, so a focused December compares with November and the following
                        // January.
                        DateTime CurMonth = new DateTime(FocusedDate.Year, FocusedDate.Month, 1);
                        DateTime NxtMonth = CurMonth.AddMonths(1);
                        DateTime PrvMonth = CurMonth.AddMonths(-1);
                        IEnumerable<Booking> PreviousSearch = IncludedBookings.Cast<Booking>().Where(lBooking => lBooking.Year == PrvMonth.Year && lBooking.Month == PrvMonth.Month);
                        IEnumerable<Booking> NextSearch = IncludedBookings.Cast<Booking>().Where(lBooking => lBooking.Year == NxtMonth.Year && lBooking.Month == NxtMonth.Month);
                        foreach (var item in PreviousSearch)
                        {
                            // The neighbouring-month totals sum every included booking regardless
                            // of Kind, like TotalCurrentMonth.
                            TotalPreviousMonth += item.AmountWithSign;
                        }
                        foreach (var item in NextSearch)
                        {
                            TotalNextMonth += item.AmountWithSign;
                        }
                        // The percentage against the average is computed only for a non-zero
                        // average, so a zero average leaves the earlier values
                        // unchanged.
                        if (MonthlyAverage != 0)
                        {
                            // Example: a current month of −150 against an average of −100 gives
                            // −50, and −50 × 100 / 100 = −50 percent.
                            AmtAvCurMth = TotalCurrentMonth - MonthlyAverage;
                            PrcAvCurMth = Math.Round(((AmtAvCurMth * 100) / Math.Abs(MonthlyAverage)), 2);
                        }
                        // Expenditures are summed with their negative sign, so for both kinds a
                        // positive difference reads as an improvement: more revenue, or less
                        // spending, in the current month.
                        DiffAmtNxtMth = TotalNextMonth == 0 ? 0 : TotalCurrentMonth - TotalNextMonth;
                        // An empty neighbouring month, whose total is zero, gives a difference of
                        // zero rather than the full current total.
                        DiffAmtPrvMth = TotalPreviousMonth == 0 ? 0 : TotalCurrentMonth - TotalPreviousMonth;
                        // The percentage is taken relative to the current month, not the compared
                        // one, with 1 used for a zero current total. Current −150 and previous
                        // −100 give −50, and −50 × 100 / 150 ≈ −33.33. Current 0 and previous −100
                        // give 100 × 100 / 1 = 10000.
                        DiffPrcPrvMth = Convert.ToDecimal(TotalPreviousMonth == 0 ? 0 : Math.Round(Convert.ToDouble((DiffAmtPrvMth * 100) / Math.Abs(TotalCurrentMonth == 0 ? 1 : TotalCurrentMonth)), 2));
                        DiffPrcNxtMth = Convert.ToDecimal(TotalNextMonth == 0 ? 0 : Math.Round(Convert.ToDouble((DiffAmtNxtMth * 100) / Math.Abs(TotalCurrentMonth == 0 ? 1 : TotalCurrentMonth)), 2));
                    }
                }
                else
                {
                    // With no counted bookings every derived value is zeroed, while Total, Maximum
                    // and the month totals keep what the loop above produced.
                    PerBooking = 0;
                    MonthlyAverage = 0;
                    AverageMonthlyBookings = 0;
                    AmtAvCurMth = 0;
                    PrcAvCurMth = 0;
                    DiffAmtPrvMth = 0;
                    DiffAmtNxtMth = 0;
                    DiffPrcPrvMth = 0;
                    DiffPrcNxtMth = 0;
                }
            }
            catch (Exception ex)
            {
                // Any failure is rethrown as a new exception that names the method and class and
                // carries the original one. Nothing is rolled back, so properties set before the
                // failure keep their new values.
                throw CA.CreateNewException("Sub [Calculate] in Class [CategoryStatistic]", ex);
            }
        }

        #endregion Public Methods

        #endregion Methods
    }
}
