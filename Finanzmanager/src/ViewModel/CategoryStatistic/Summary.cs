/*
 * Computes per-category booking statistics for a chosen period, with one IntervalBase subclass per
 * kind of period. This includes the whole date range and a selected year compared with the years
 * beside it. Summary pairs an expenditure interval and a revenue interval for one category, and
 * routes each booking to one of them by Kind. It also collapses a side that has no bookings. Each
 * Calculate drops skipped bookings and sums amounts of its own kind. It also tracks the extreme
 * booking and derives averages from whatever bookings the interval holds when it runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.ComponentModel.DataAnnotations;
using System.ComponentModel;
using System.Collections.Specialized;

using System.Windows;

using Finanzmanager.Model;
using Finanzmanager.CustomTypes;
using Finanzmanager.Classes.Functions;
using Finanzmanager.ViewModel.Control;

namespace Finanzmanager.ViewModel.CategoryStatistic
{
  /// <summary>
  /// Adds two averages over the full StartDate to EndDate range: one per calendar month spanned,
  /// and one per month that actually has bookings.
  /// </summary>
  public class IntervalWholeRange : IntervalBase
  {
    #region Variables
    private decimal _MonthlyAverage;
    #endregion

    #region Properties
    [ReadOnly(true)]
    [Position(1, 1, 2)]
    [Category("CategoryTotal")]
    [DisplayName("PropertyMonthlyAverage")]
    [DataType(DataType.Currency)]
    public decimal MonthlyAverage
    {
      get
      {
        return _MonthlyAverage;
      }
      set
      {
        _MonthlyAverage = value;
        OnPropertyChanged(nameof(MonthlyAverage));
      }
    }

    #region AverageMonthlyBookings
    private decimal _AverageMonthlyBookings;
    [ReadOnly(true)]
    [Position(1, 1, 2)]
    [Category("CategoryTotal")]
    [DisplayName("PropertyAverageMonthlyBookings")]
    [DataType(DataType.Currency)]
    public decimal AverageMonthlyBookings
    {
      get
      {
        return _AverageMonthlyBookings;
      }
      set
      {
        _AverageMonthlyBookings = value;
        OnPropertyChanged(nameof(AverageMonthlyBookings));
      }
    }
    #endregion

    /// <summary>
    /// Whole months plus the leftover fraction of EndDate's month, rounded up. For example, 1 Jan
    /// to 20 Mar gives 2 whole months plus 19/31, which is 2.61 and rounds up to 3. For 15 Jan to
    /// 10 Mar, the leftover is -5/31, giving 1.84 and then 2.
    /// </summary>
    [Browsable(false)]
    public double ConsideredMonths
    {
      get
      {
        double lValue;

        var lDiffDate = (EndDate.Year - StartDate.Year) * 12 + (EndDate.Month - StartDate.Month);
        var lMonthDays = (double)(EndDate - StartDate.AddMonths(lDiffDate)).Days / DateTime.DaysInMonth(EndDate.Year, EndDate.Month);
        
        lValue = lDiffDate + lMonthDays;
        lValue = Math.Ceiling(lValue);

        return lValue;
      }
    }

    /// <summary>
    /// Counts distinct year-month pairs among bookings not skipped by ID. For example, bookings on
    /// 3 Jan, 20 Jan and 5 Mar give 2. The ordering has no effect on the count.
    /// </summary>
    [Browsable(false)]
    public int BookingMonthsCount
    {
      get
      {
        var t = Bookings.Where(b => SkippedBookings.ToList().Find(lSkippedBooking => lSkippedBooking.ID == b.ID) == null)
          .GroupBy(b => new { b.Date.Year, b.Date.Month }).OrderBy(g => g.Key.Year).ThenBy(g => g.Key.Month)
          .ToList();

        if (t is null)
          return 1;

        return t.Count;
      }
    }
    #endregion

    #region Constructors

    public IntervalWholeRange(Category Category, Dictionary<string, string> lngDict, string ValuesKind, DateTime StartDate, DateTime EndDate)
      : base(Category, lngDict, ValuesKind, StartDate, EndDate)
    {

    }
    #endregion

    #region Functions
    /// <summary>
    /// Recomputes everything from Bookings minus SkippedBookings. Matching is by ID only, and
    /// SkippedBookings is re-materialised for every booking.
    /// </summary>
    public override void Calculate()
    {
      try
      {
        // Total, Maximum and DateOfMaxValue are reset here, so repeated calls start from scratch.
        Total = decimal.Zero;
        Maximum = decimal.Zero;
        DateOfMaxValue = default(DateTime);

        // Ermittle Einnahme/Ausgabe-Buchungen
        Finanzmanager.CustomTypes.List<Booking> lBookingList = new Finanzmanager.CustomTypes.List<Booking>(false, ",");

        foreach (var Booking in Bookings)
        {
          var lSkippedBooking = SkippedBookings.ToList().Find(lSkipped => lSkipped.ID == Booking.ID);
          if (lSkippedBooking == null)
            lBookingList.Add(Booking);
        }

        foreach (Booking lBooking in lBookingList)
        {
          // Only bookings whose Kind equals ValuesKind add to Total. The extreme-value test below
          // compares AmountWithSign without checking Kind.
          decimal LValue = lBooking.Kind == ValuesKind ? lBooking.AmountWithSign : decimal.Zero;

          Total += LValue;

          // Ermittle den Buchungsstichtag mit der höchsten Einnahme/Ausgabe? 
          if (((ValuesKind == Booking.Expenditure) && (Maximum >= lBooking.AmountWithSign)) ||
             ((ValuesKind == Booking.Revenue) && (Maximum <= lBooking.AmountWithSign)))
          {
            Maximum = lBooking.AmountWithSign;
            DateOfMaxValue = lBooking.Date;
          }
        }

        // When BookingCount is not positive, PerBooking and both averages keep the values from an
        // earlier call. Total and Maximum are reset either way.
        if (BookingCount > 0)
        {
          PerBooking = (BookingCount <= 0) ? decimal.Zero : decimal.Round(Total / BookingCount, 2);
          // The divisor is held at 1 or more: a one-day range gives 0 considered months and
          // divides by 1. Otherwise, for example, a Total of -600 over 3 considered months gives
          // -200.
          MonthlyAverage = (decimal)Math.Round(Convert.ToDouble(Total) / Math.Max(1d, ConsideredMonths), 2);
          // Divides by months that contain bookings rather than months spanned. For example, -600
          // with bookings in only 2 months gives -300.
          AverageMonthlyBookings = (decimal)Math.Round(Convert.ToDouble(Total) / BookingMonthsCount, 2);
        }
      }
      catch (Exception ex)
      {
        // Wraps any failure with a text naming this method, so the caller sees where the
        // calculation broke.
        throw Finanzmanager.Classes.Functions.Common.CreateNewException("Sub [Calculate] in Class [CategoryStatistic]", ex);
      }
    }
    #endregion
  }

  /// <summary>
  /// Adds totals for SelectedYear and for the years just before and after it, plus the difference
  /// of each neighbour against the selected year.
  /// </summary>
  public class IntervalYear : IntervalBase
  {
    #region Variables
    private int _SelectedYear;

    private decimal _TotalPreviousYear;
    private decimal _TotalNextYear;
    private decimal _TotalCurrentYear;
    private decimal _DiffAmountNextYear;
    private decimal _DiffAmountPrevoiusYear;
    #endregion

    #region Properties
    [ReadOnly(true)]
    [Position(3, 1, 3)]
    [Category("CategoryCompareYears")]
    [DisplayName("PropertyTotalPreviousYear")]
    [DataType(DataType.Currency)]
    public decimal TotalPreviousYear
    {
      get
      {
        return _TotalPreviousYear;
      }
      set
      {
        _TotalPreviousYear = value;
        OnPropertyChanged(nameof(TotalPreviousYear));
      }
    }

    [ReadOnly(true)]
    [Position(1, 1, 3)]
    [Category("CategoryCompareYears")]
    [DisplayName("PropertyTotalNextYear")]
    [DataType(DataType.Currency)]
    public decimal TotalNextYear
    {
      get
      {
        return _TotalNextYear;
      }
      set
      {
        _TotalNextYear = value;
        OnPropertyChanged(nameof(TotalNextYear));
      }
    }

    [ReadOnly(true)]
    [Position(2, 1, 3)]
    [Category("CategoryCompareYears")]
    [DisplayName("PropertyDiffAmountNextYear")]
    [DataType(DataType.Currency)]
    public decimal DiffAmountNextYear
    {
      get
      {
        return _DiffAmountNextYear;
      }
      set
      {
        _DiffAmountNextYear = value;
        OnPropertyChanged(nameof(DiffAmountNextYear));
      }
    }

    [ReadOnly(true)]
    [Position(4, 1, 3)]
    [Category("CategoryCompareYears")]
    [DisplayName("PropertyDiffAmountPrevoiusYear")]
    [DataType(DataType.Currency)]
    public decimal DiffAmountPrevoiusYear
    {
      get
      {
        return _DiffAmountPrevoiusYear;
      }
      set
      {
        _DiffAmountPrevoiusYear = value;
        OnPropertyChanged(nameof(DiffAmountPrevoiusYear));
      }
    }

    [ReadOnly(true)]
    [Position(1, 1, 2)]
    [Category("CategorySelectedYear")]
    [DisplayName("PropertyTotalCurrentYear")]
    [DataType(DataType.Currency)]
    public decimal TotalCurrentYear
    {
      get
      {
        return _TotalCurrentYear;
      }
      set
      {
        _TotalCurrentYear = value;
        OnPropertyChanged(nameof(TotalCurrentYear));
      }
    }

    [ReadOnly(true)]
    [Position(1, 1, 2)]
    [Category("CategorySelectedYear")]
    [DisplayName("PropertyFocusedDate")]
    public int SelectedYear
    {
      get { return _SelectedYear; }
      set
      {
        _SelectedYear = value;
        OnPropertyChanged(nameof(SelectedYear));
      }
    }
    #endregion

    #region Constructors

    public IntervalYear(Category Category, Dictionary<string, string> lngDict, string ValuesKind, DateTime StartDate, DateTime EndDate, int SelectedYear)
      : base(Category, lngDict, ValuesKind, StartDate, EndDate)
    {
      this.SelectedYear = SelectedYear;
    }
    #endregion

    #region Functions
    /// <summary>
    /// Resets six figures before summing, so repeated calls do not accumulate. The difference
    /// values are always overwritten below.
    /// </summary>
    public override void Calculate()
    {
      try
      {
        Total = decimal.Zero;
        Maximum = decimal.Zero;
        DateOfMaxValue = default(DateTime);
        TotalNextYear = decimal.Zero;
        TotalCurrentYear = decimal.Zero;
        TotalPreviousYear = decimal.Zero;

        Finanzmanager.CustomTypes.List<Booking> lBookingList = new Finanzmanager.CustomTypes.List<Booking>(false, ",");                         // Ermittelt Einnahme-/ Ausgabe- Buchungen 

        foreach (var Booking in Bookings)
        {
          var lSkippedBooking = SkippedBookings.ToList().Find(lSkipped => lSkipped.ID == Booking.ID);
          if (lSkippedBooking == null)
            lBookingList.Add(Booking);
        }

        foreach(Booking lBooking in lBookingList)
        {
          decimal LValue = lBooking.Kind == ValuesKind ? lBooking.AmountWithSign : decimal.Zero;

          Total += LValue;

          // Ermittle den Buchungsstichtag mit der höchsten Einnahme/Ausgabe?
          if (( ValuesKind == Booking.Expenditure && Maximum >= lBooking.AmountWithSign ) ||
              ( ValuesKind == Booking.Revenue && Maximum <= lBooking.AmountWithSign ))
          {
            Maximum = lBooking.AmountWithSign;
            DateOfMaxValue = lBooking.Date;
          }

          // Year buckets add AmountWithSign regardless of Kind. Bookings outside these three years
          // count only toward Total and the extreme value.
          if (lBooking.Date.Year == SelectedYear)
            TotalCurrentYear += lBooking.AmountWithSign;
          else if (lBooking.Date.Year == (SelectedYear + 1))
            TotalNextYear += lBooking.AmountWithSign;
          else if (lBooking.Date.Year == (SelectedYear - 1))
            TotalPreviousYear += lBooking.AmountWithSign;
        }

        // Unlike the whole-range version, PerBooking is reset to zero here when there are no
        // bookings.
        PerBooking = BookingCount <= 0 ? decimal.Zero : decimal.Round(Total / BookingCount, 2);

        // Revenue takes the selected year minus the neighbour, so a current 1200 against a
        // previous 1000 gives +200. Expenditure reverses the order. A neighbour total of zero
        // yields a difference of zero rather than the full current amount.
        if (ValuesKind == Booking.Revenue)
        {
          DiffAmountNextYear = TotalNextYear == decimal.Zero ? decimal.Zero : TotalCurrentYear - TotalNextYear;
          DiffAmountPrevoiusYear = TotalPreviousYear == decimal.Zero ? decimal.Zero : TotalCurrentYear - TotalPreviousYear;
        }
        else
        {
          DiffAmountNextYear = TotalNextYear == decimal.Zero ? decimal.Zero : TotalNextYear - TotalCurrentYear;
          DiffAmountPrevoiusYear = TotalPreviousYear == decimal.Zero ? decimal.Zero : TotalPreviousYear - TotalCurrentYear;
        }
      }
      catch (Exception ex)
      {
        throw Finanzmanager.Classes.Functions.Common.CreateNewException("Sub [Calculate] in Class [CategoryStatistic]", ex);
      }
    }
    #endregion
  }

  public class Summary : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// Marshals to the UI dispatcher exactly as the intervals do, so bound views receive
    /// notifications on their own thread.
    /// </summary>
    protected void OnPropertyChanged(string PropertyName)
    {
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        Application.Current.Dispatcher.BeginInvoke(new Action(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    #region Variables
    private Category _Category;

    private ObservableCollection<Booking> _Bookings = new ObservableCollection<Booking>();

    private ChartValue _ChartValue;
    #endregion

    #region Constructors

    /// <summary>
    /// Seeds both visibility keys so that TransferBookings can assign by key. Every public
    /// constructor chains here first.
    /// </summary>
    private Summary()
    {
      Visibility = new Dictionary<string, Visibility>()
      {
        { "Revenue", System.Windows.Visibility.Visible },
        { "Expenditure", System.Windows.Visibility.Visible }
      };
    }

    /// <summary>
    /// ChartValue is assigned through its property, which may set Category from ChartValue.Data.
    /// The intervals are created afterwards, so they receive that Category, or null when ChartValue
    /// is null.
    /// </summary>
    public Summary(ChartValue ChartValue, Dictionary<string, string> lngDict, DateTime StartDate, DateTime EndDate, DateTime SelectedDate) : this()
    {
      if(ChartValue != null)
      {
        this.ChartValue = ChartValue;
        this.Category = Category;
      }

      this.Expenditure = new IntervalMonth(Category, lngDict, Booking.Expenditure, StartDate, EndDate, SelectedDate);
      this.Revenue = new IntervalMonth(Category, lngDict, Booking.Revenue, StartDate, EndDate, SelectedDate);
    }

    /// <summary>
    /// Same order as above, but builds quarter intervals from SelectedQuarter.
    /// </summary>
    public Summary(ChartValue ChartValue, Dictionary<string, string> lngDict, DateTime StartDate, DateTime EndDate, KeyValuePair<int, int> SelectedQuarter) : this()
    {
      if (ChartValue != null)
      {
        this.ChartValue = ChartValue;
        this.Category = Category;
      }

      this.Expenditure = new IntervalQuarter(Category, lngDict, Booking.Expenditure, StartDate, EndDate, SelectedQuarter);
      this.Revenue = new IntervalQuarter(Category, lngDict, Booking.Revenue, StartDate, EndDate, SelectedQuarter);
    }

    /// <summary>
    /// Same order as above, but builds year intervals comparing SelectedYear with its neighbours.
    /// </summary>
    public Summary(ChartValue ChartValue, Dictionary<string, string> lngDict, DateTime StartDate, DateTime EndDate, int SelectedYear) : this()
    {
      if (ChartValue != null)
      {
        this.ChartValue = ChartValue;
        this.Category = Category;
      }

      this.Expenditure = new IntervalYear(Category, lngDict, Booking.Expenditure, StartDate, EndDate, SelectedYear);
      this.Revenue = new IntervalYear(Category, lngDict, Booking.Revenue, StartDate, EndDate, SelectedYear);
    }
    #region WholeYear
    /// <summary>
    /// Same order as above, but builds whole-range intervals with no selected period.
    /// </summary>
    public Summary(ChartValue ChartValue, Dictionary<string, string> lngDict, DateTime StartDate, DateTime EndDate) : this()
    {
      if (ChartValue != null)
      {
        this.ChartValue = ChartValue;
        this.Category = Category;
      }

      this.Expenditure = new IntervalWholeRange(Category, lngDict, Booking.Expenditure, StartDate, EndDate);
      this.Revenue = new IntervalWholeRange(Category, lngDict, Booking.Revenue, StartDate, EndDate);
    }
    #endregion

    #endregion

    #region Properties
    /// <summary>
    /// Entries are changed in place by TransferBookings, which raises the notification for this
    /// property itself.
    /// </summary>
    [Browsable(false)]
    public Dictionary<string, Visibility> Visibility { get; set; }

    [Category("Revenue")]
    public IntervalBase Revenue { get; }

    [Category("Expenditure")]
    public IntervalBase Expenditure { get; }

    [Browsable(false)]
    public ObservableCollection<Booking> Bookings
    {
      get
      {
        return _Bookings;
      }
      // Detaches from the old collection, transfers the new bookings, then attaches. Setting null
      // empties both intervals. No PropertyChanged is raised for Bookings.
      set
      {
        if (_Bookings != null)
          _Bookings.CollectionChanged -= Bookings_Changed;

        _Bookings = value;

        TransferBookings();

        if (_Bookings != null)
          _Bookings.CollectionChanged += Bookings_Changed;
      }
    }

    [Browsable(false)]
    public Category Category
    {
      get
      {
        return _Category;
      }
      set
      {
        _Category = value;
        OnPropertyChanged(nameof(Category));
      }
    }

    [Browsable(false)]
    public ChartValue ChartValue
    {
      get
      {
        return _ChartValue;
      }
      // Category changes only when Data is a Category; otherwise the previous Category stays. No
      // notification is raised for ChartValue itself.
      set
      {
        _ChartValue = value;
        
        if(ChartValue != null)
        {
          if (ChartValue.Data != null && ChartValue.Data is Category)
            this.Category = (Category)ChartValue.Data;
        }
      }
    }
    #endregion

    #region Methodes
    /// <summary>
    /// Any add, remove, move or reset causes a full re-split rather than an incremental update.
    /// </summary>
    private void Bookings_Changed(object sender, NotifyCollectionChangedEventArgs e)
    {
      TransferBookings();
    }

    /// <summary>
    /// Clears both sides and re-splits: a booking whose Kind is not Expenditure goes to Revenue.
    /// Statistics are not recalculated here. With a null collection, it returns before updating
    /// Visibility, which therefore keeps its earlier values.
    /// </summary>
    private void TransferBookings()
    {
      Expenditure.Bookings.Clear();
      Revenue.Bookings.Clear();

      if (Bookings == null)
        return;
      
      Bookings
        .ForEach(
          lBooking => { 
            if(lBooking.Kind == Booking.Expenditure)
              Expenditure.Bookings.Add(lBooking);
            else
              Revenue.Bookings.Add(lBooking);
          }
        );

      // For example, three expenditure bookings and no revenue bookings leave Expenditure visible
      // and collapse Revenue.
      Visibility["Revenue"] = Revenue.BookingCount > 0 ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
      Visibility["Expenditure"] = Expenditure.BookingCount > 0 ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;

      OnPropertyChanged(nameof(Visibility));
    }
    #endregion
  }
}
