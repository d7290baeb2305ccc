/*
 * Holds the statistics for one category over a date range and keeps them current. Assigning
 * Bookings or SkippedBookings, or changing either collection, calls the abstract Calculate, which
 * a subclass implements to fill Total, Maximum, DateOfMaxValue and PerBooking. Each setter raises
 * PropertyChanged, and a notification raised off the UI thread is first posted to the application
 * dispatcher. The constructor assigns both collections before the other state, so Calculate
 * already runs during construction while Bookings is empty and ValuesKind, Category and the dates
 * still hold their defaults.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.CustomTypes;
using Finanzmanager.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Windows;
using Finanzmanager.Model.Base;
using DataAnnotations = System.ComponentModel.DataAnnotations;
using ObservableCollection = Finanzmanager.CustomTypes.ObservableCollection<Finanzmanager.Model.Booking>;

namespace Finanzmanager.ViewModel.CategoryStatistic
{
    [TypeConverter(typeof(PropertyTypeConverter))]
    public abstract class IntervalBase : INotifyPropertyChanged
    {
        #region Private Properties

        /// <summary>
        /// Dictionary handed in by the constructor; it is only stored here and exposed through
        /// lngDict.
        /// </summary>
        private Dictionary<string, string> _lngDict;
        private decimal _Total;
        private decimal _Maximum;
        private decimal _PerBooking;
        private DateTime _DateOfMaxValue;
        private Model.Category _Category;
        /// <summary>
        /// Whichever collections are current are subscribed to Calculate. They are changed only
        /// through their properties, so the subscription moves with the instance.
        /// </summary>
        private ObservableCollection _Bookings;
        private ObservableCollection _SkippedBookings;

        #endregion Private Properties

        #region Methods

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string PropertyName)
        {
            // CheckAccess is false on a worker thread. The call then re-enters itself
            // asynchronously on the UI thread, so listeners receive the event there, possibly
            // after the setter has returned.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.BeginInvoke((Action)(() =>
                {
                    OnPropertyChanged(PropertyName);
                }));
                return;
            }
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
        }

        #endregion Methods

        #region Properties

        /// <summary>
        /// Derived Calculate compares this with each booking's Kind. It holds Booking.Expenditure
        /// until the constructor overwrites it.
        /// </summary>
        [Browsable(false)]
        public string ValuesKind { get; set; } = Booking.Expenditure;

        #endregion Properties

        #region Constructor

        public IntervalBase(Model.Category Category, Dictionary<string, string> lngDict, string ValuesKind, DateTime StartDate, DateTime EndDate)
        {
            // Bookings is assigned first, and its setter calls the virtual Calculate before the
            // derived constructor body runs and while SkippedBookings is still null. An override
            // must therefore handle an empty Bookings and a null SkippedBookings.
            Bookings = new ObservableCollection();
            SkippedBookings = new ObservableCollection();

            // These assignments do not call Calculate, so a changed ValuesKind, Category or date
            // range takes effect only on the next collection change or an explicit Calculate call.
            this.ValuesKind = ValuesKind;
            this.lngDict = lngDict;
            this.Category = Category;
            this.StartDate = StartDate;
            this.EndDate = EndDate;
        }

        #endregion Constructor

        #region Other Properties

        #region Public Properties

        #region Category

        #region Values

        /// <summary>
        /// Total, Maximum, DateOfMaxValue and PerBooking are written only by Calculate. ReadOnly
        /// marks them as not editable in a property grid.
        /// </summary>
        [ReadOnly(true)]
        [Position(1, 0, 1)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyTotal")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal Total
        {
            get { return _Total; }
            set { _Total = value; OnPropertyChanged("Total"); }
        }

        [ReadOnly(true)]
        [Position(2, 0, 1)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyMaximum")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal Maximum
        {
            get { return _Maximum; }
            set { _Maximum = value; OnPropertyChanged("Maximum"); }
        }

        [ReadOnly(true)]
        [Position(3, 0, 1)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyDateOfMaxValue")]
        public DateTime DateOfMaxValue
        {
            get { return _DateOfMaxValue; }
            set { _DateOfMaxValue = value; OnPropertyChanged("DateOfMaxValue"); }
        }

        [ReadOnly(true)]
        [Position(4, 0, 1)]
        [Category("CategoryTotal")]
        [DisplayName("PropertyPerBooking")]
        [DataAnnotations.DataType(DataAnnotations.DataType.Currency)]
        public decimal PerBooking
        {
            get { return _PerBooking; }
            set { _PerBooking = value; OnPropertyChanged("PerBooking"); }
        }

        #endregion Values

        [Browsable(false)]
        public string Name
        {
            // Name and ID fall back to an empty string and 0 when no category is set. Neither
            // raises its own notification when Category changes.
            get { return this.Category == null ? "" : this.Category.FullName; }

        }

        [Browsable(false)]
        public Dictionary<string, string> lngDict
        {
            get { return _lngDict; }
            set { _lngDict = value; OnPropertyChanged("lngDict"); }
        }

        [Browsable(false)]
        public int ID
        {
            get { return this.Category == null ? 0 : this.Category.ID; }
        }

        [Browsable(false)]
        public Model.Category Category
        {
            get { return _Category; }
            set { _Category = value; OnPropertyChanged("Category"); }
        }

        [Browsable(false)]
        public ObservableCollection SkippedBookings
        {
            get { return _SkippedBookings; }
            set
            {
                // Detaching the old collection before replacing it stops a discarded collection
                // from triggering Calculate on this instance. A null value is allowed and leaves
                // nothing subscribed.
                if (_SkippedBookings != null)
                    SkippedBookings.CollectionChanged -= SkippedBookings_Changed;

                _SkippedBookings = value;

                if (_SkippedBookings != null)
                    SkippedBookings.CollectionChanged += SkippedBookings_Changed;

                OnPropertyChanged("SkippedBookings");
                // Calculate runs after the new collection is in place, so it reads the
                // replacement.
                Calculate();
            }
        }

        [Browsable(false)]
        public ObservableCollection Bookings
        {
            get { return _Bookings; }
            set
            {
                // Same detach, store, attach, recalculate order as SkippedBookings.
                if (Bookings != null)
                    Bookings.CollectionChanged -= Bookings_Changed;

                _Bookings = value;

                if (Bookings != null)
                    Bookings.CollectionChanged += Bookings_Changed;

                OnPropertyChanged("Bookings");
                Calculate();
            }
        }

        [Browsable(false)]
        public int BookingCount
        {
            // This counts only bookings that are not skipped, matching the bookings in the totals.
            get
            {
                int count = 0;
                // Example: 5 bookings, 2 of them contained in SkippedBookings, gives 3. A null
                // SkippedBookings counts all 5.
                foreach (var booking in Bookings)
                    if (SkippedBookings == null || !SkippedBookings.Contains(booking))
                        count++;
                return count;
            }
        }

        [Browsable(false)]
        public DateTime StartDate { get; set; }

        /// <summary>
        /// StartDate and EndDate are plain properties; IntervalMonth reads them in
        /// ConsideredMonths.
        /// </summary>
        [Browsable(false)]
        public DateTime EndDate { get; set; }

        #endregion Public Properties

        #endregion Category

        #endregion Other Properties

        #region Methods

        #region Public Methods

        /// <summary>
        /// Implementations recompute every statistic from Bookings and SkippedBookings. This runs
        /// on each collection change, so a single Add causes a full recomputation.
        /// </summary>
        public abstract void Calculate();

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Every change kind leads to a full recompute, because the event arguments are not
        /// inspected.
        /// </summary>
        private void Bookings_Changed(object sender, NotifyCollectionChangedEventArgs e)
        {
            Calculate();
        }

        private void SkippedBookings_Changed(object sender, NotifyCollectionChangedEventArgs e)
        {
            Calculate();
        }

        #endregion Private Methods

        #endregion Methods
    }
}
