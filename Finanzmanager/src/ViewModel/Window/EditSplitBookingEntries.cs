/*
 * Edits the split entries of a booking and reports how much of an entered invoice total is still
 * unassigned. Setting Booking copies its SplitEntries into an observable collection. The
 * SplitBookingEntries setter moves the collection and per-entry change handlers from the old
 * collection to the new one. Any add, remove or entry property change writes the whole collection
 * back to Booking.SplitEntries as a new list and refreshes RemainingNotice.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Collections.Specialized;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class EditSplitBookingEntries : ViewModelBase
    {
        #region fields
        private decimal? _TotalOrderValue;
        private Booking _Booking;
        private ObservableCollection<SplitBookingEntry> _SplitBookingEntries;

        #endregion
        #region properties
        public decimal? TotalOrderValue
        {
            get => _TotalOrderValue;
            set
            {
                // Zero and negative totals are stored as null, which makes RemainingNotice empty.
                // Null itself passes through unchanged, because null <= 0 is false.
                if (value <= 0)
                {
                    value = null;
                }
                _TotalOrderValue = value;
                OnPropertyChanged(nameof(TotalOrderValue));
                OnPropertyChanged(nameof(RemainingNotice));
            }
        }
        #endregion
        #region from interface
        public string RemainingNotice
        {
            get
            {
                // Remaining is the total minus the sum of all entry amounts. Total 100 with
                // amounts 30 and 70 gives 0, "completely divided". Amounts 30 and 80 give -10, the
                // mismatch warning. A single entry of 30 gives 70, shown as currency in the
                // current culture.
                if (TotalOrderValue != null)
                {
                    if (TotalOrderValue > 0)
                    {
                        decimal Remaining = TotalOrderValue.HasValue ? TotalOrderValue.Value : 0;
                        if (SplitBookingEntries != null && SplitBookingEntries.Count > 0)
                        {
                            SplitBookingEntries.ForEach(lSplit => Remaining -= lSplit.Amount);
                        }
                        if (Remaining == 0)
                        {
                            return lng.GetValue("EditSplitBookingEntries",
                                                "TxtCompletelyDivided",
                                                "Rechnungsbetrag vollständig aufgeteilt.");
                        }
                        else if (Remaining < 0)
                        {
                            return lng.GetValue("EditSplitBookingEntries",
                                                "TxtTotalOrderMismatch",
                                                "ACHTUNG: Rechnungsbetrag stimmt nicht!!!");
                        }
                        return string.Format(lng.GetValue("EditSplitBookingEntries",
                                                          "TxtRemaining",
                                                          "{0} sind noch nicht verteilt."),
                                             string.Format("{0:C}", Remaining));
                    }
                }
                return string.Empty;
            }
        }

        public Booking Booking
        {
            get => _Booking;
            set
            {
                _Booking = value;
                OnPropertyChanged(nameof(Booking));

                ObservableCollection<SplitBookingEntry> tmpItems = new ObservableCollection<SplitBookingEntry>();
                // Entries are added one by one, so the collection holds the same entry objects
                // that the booking's list held.
                value.SplitEntries.ForEach(lObject => tmpItems.Add(lObject));
                SplitBookingEntries = tmpItems;
            }
        }

        public ObservableCollection<SplitBookingEntry> SplitBookingEntries
        {
            get => _SplitBookingEntries;
            set
            {
                // Handlers are detached from the old collection and its entries first, so a
                // replaced collection no longer writes back to Booking.
                if (SplitBookingEntries != null)
                {
                    //unregister event handler from old collection
                    SplitBookingEntries.CollectionChanged -= SplitBookingEntries_Changed;

                    SplitBookingEntries.ForEach(lObject => lObject.PropertyChanged -= SplitBookingEntry_PropertyChanged);
                }
                _SplitBookingEntries = value;
                if (SplitBookingEntries != null)
                {
                    //register event handler for the new collection
                    SplitBookingEntries.CollectionChanged += SplitBookingEntries_Changed;

                    SplitBookingEntries.ForEach(lObject => lObject.PropertyChanged += SplitBookingEntry_PropertyChanged);
                }
                OnPropertyChanged(nameof(SplitBookingEntries));
                OnPropertyChanged(nameof(RemainingNotice));
            }
        }

        private void SplitBookingEntries_Changed(object o, NotifyCollectionChangedEventArgs e)
        {
            // The booking receives a fresh list built from the collection on every change.
            Booking.SplitEntries = SplitBookingEntries.ToList();
            if (SplitBookingEntries != null)
            {
                // Every entry is detached and then reattached, so newly added entries get exactly
                // one handler and existing ones do not get a second. Detaching a handler that was
                // never attached has no effect.
                SplitBookingEntries.ForEach(lObject => lObject.PropertyChanged -= SplitBookingEntry_PropertyChanged);
                SplitBookingEntries.ForEach(lObject => lObject.PropertyChanged += SplitBookingEntry_PropertyChanged);
            }
            OnPropertyChanged(nameof(RemainingNotice));
        }

        private void SplitBookingEntry_PropertyChanged(object o, PropertyChangedEventArgs e)
        {
            // A change to any property of an entry, not only its amount, rewrites the booking's
            // list and recomputes the notice.
            Booking.SplitEntries = SplitBookingEntries.ToList();
            OnPropertyChanged(nameof(RemainingNotice));
        }

        #endregion
        #region ctor
        /// <summary>
        /// ctor
        /// </summary>
        public EditSplitBookingEntries(string name, IUnityContainer unityContainer) : base(name,
                                                                                           unityContainer)
        {

        }
        #endregion
    }
}
