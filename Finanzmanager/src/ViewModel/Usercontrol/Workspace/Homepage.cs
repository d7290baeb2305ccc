/*
 * Keeps a monthly summary of income and spending for the selected bank account, computed from
 * ProgramInfo.MonthBookings and shown through properties that raise change notification. The
 * constructor subscribes to settings changes, program-info changes and repository updates, and
 * each of these calls Calculate. Switching to the view also calls Calculate. Calculate rebuilds
 * every total from scratch, so the handlers share no state beyond the backing fields it
 * overwrites. When no account is selected, or the application is still starting, Calculate returns
 * early and the previous values stay shown.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Functions.Converter;
using Finanzmanager.Controller;
using Finanzmanager.Model;
using Microsoft.Practices.Unity;
using System;
using System.Linq;
using System.Windows;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace {
    public class Homepage : WorkspaceBase {
        private double _Revenue;
        private double _Remaining;
        private double _Expenditure;
        private double _TotalRevenue;
        private double _RegularRevenue;
        private double _TotalExpenditure;
        private double _RegularExpenditure;

        public Homepage(string name, bool preRender, Microsoft.Practices.Unity.IUnityContainer unityContainer = null) : base(name, preRender, unityContainer) {
            // Until one of these events fires or the view is switched to, all totals keep their
            // default of zero.
            ProgramSetting.PropertyChanged += ProgamSettings_PropertyChanged;
            ProgramInfo.PropertyChanged += ProgammInfos_PropertyChanged;
            ProgramInfo.RepositoryUpdated += RepositoryUpdated;
        }

        /// <summary>
        /// Eingenommen
        /// </summary>
        public double Revenue {
            get {
                return _Revenue;
            }
            set {
                _Revenue = value;
                OnPropertyChanged("Revenue");
            }
        }

        /// <summary>
        /// Ausgegeben
        /// </summary>
        public double Expenditure {
            get {
                return _Expenditure;
            }
            set {
                _Expenditure = value;
                OnPropertyChanged("Expenditure");
            }
        }

        /// <summary>
        /// Regelmäßig Ausgaben
        /// </summary>
        public double RegularExpenditure {
            get {
                return _RegularExpenditure;
            }
            set {
                _RegularExpenditure = value;
                OnPropertyChanged("RegularExpenditure");
            }
        }

        /// <summary>
        /// Regelmäßig Einnahmen
        /// </summary>
        public double RegularRevenue {
            get {
                return _RegularRevenue;
            }
            set {
                _RegularRevenue = value;
                OnPropertyChanged("RegularRevenue");
            }
        }

        /// <summary>
        /// Restbetrag
        /// </summary>
        public double Remaining {
            get {
                return _Remaining;
            }
            set {
                _Remaining = value;
                OnPropertyChanged("Remaining");
            }
        }

        /// <summary>
        /// TotalRevenue Einnahmen gesamt
        /// </summary>
        public double TotalRevenue {
            get {
                return _TotalRevenue;
            }
            set {
                _TotalRevenue = value;
                OnPropertyChanged("TotalRevenue");
            }
        }

        /// <summary>
        /// Ausgaben gesamt
        /// </summary>
        public double TotalExpenditure {
            get {
                return _TotalExpenditure;
            }
            set {
                _TotalExpenditure = value;
                OnPropertyChanged("TotalExpenditure");
            }
        }


        /// <summary>
        /// Aktuelle Währung
        /// </summary>
        public string CurrencySigns {
            get {
                return Common.CurrencySigns;
            }
        }

        /// <summary>
        /// Has no backing field and is derived from the setting on each read, so the handlers raise
        /// its change notification by hand after recalculating.
        /// </summary>
        public Visibility ShowCarryOver {
            get {
                if (!ProgramSetting.ConsiderPreviousMonthProfit) {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }
        #region Trigger
        /// <summary>
        /// Wenn sich Programminformationen verändert haben
        /// wird diese Funktion aufgerufen!
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ProgammInfos_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) {
            // Both sides are lowercased, so the property names match case-insensitively. Only
            // these two names trigger a recalculation.
            if (e.PropertyName.ToLower() == "BankAccountBalances".ToLower() || e.PropertyName.ToLower() == "SelectedBankAccount".ToLower()) {
                // While the ContentReader is busy, this change is ignored and nothing is
                // recalculated here.
                if (!this.IUContainer.Resolve<ContentReader>().IsBusy) {
                    this.Calculate();
                    this.OnPropertyChanged("ShowCarryOver");
                }
            }
        }

        /// <summary>
        /// Wenn sich Programmeinstellungen verändert haben
        /// wird diese Funktion aufgerufen!
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ProgamSettings_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) {
            if (e.PropertyName.ToLower() == "ConsiderPreviousMonthProfit".ToLower()) {
                this.Calculate();
                this.OnPropertyChanged("ShowCarryOver");
            }
        }
        /// <summary>
        /// Public, unlike the other handlers. It recalculates without checking whether the
        /// ContentReader is busy.
        /// </summary>
        public void RepositoryUpdated(object o, EventArgs e) {
            this.Calculate();
            this.OnPropertyChanged("ShowCarryOver");
        }
        #endregion
        private void Calculate() {
            double total_r = 0;
            double total_ex = 0;
            double revenue = 0;
            double expenditure = 0;
            // Returns before any property is set, so the totals from the last successful run stay
            // visible.
            if (ProgramInfo.SelectedBankAccount == null || ProgramInfo.IsApplicationOnStartup) {
                return;
            }
            // A negative account ID selects all month bookings, while any other ID keeps only
            // bookings of that account. Bookings with no account are dropped in that case. Both
            // branches produce a new list, so the AddRange and Remove below never change
            // MonthBookings itself.
            var Bookings = ProgramInfo.SelectedBankAccount.ID < 0 ? ProgramInfo.MonthBookings.ToList() : ProgramInfo.MonthBookings.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.ID == ProgramInfo.SelectedBankAccount.ID);

            //*****************************************
            //Splittbuchungen
            //*****************************************
            //Collect SplitBookings 
            var SplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
            //Add all Sub-Bookings from SplitBookings
            foreach (var SplitBooking in SplitBookings) {
                // SplitBookings was captured before this loop, so sub-bookings added here are not
                // expanded again, even if they are split bookings themselves.
                Bookings.AddRange(SplitBookingToBookings.ToBookings(SplitBooking));
            }
            //And at last, remove the SplitBookings
            SplitBookings.ForEach(lBooking => Bookings.Remove(lBooking));

            //*****************************************
            //Einnahmen und Ausgaben berechnen
            //*****************************************
            foreach (Booking lBooking in Bookings) {
                // Preview bookings never count toward any total.
                if (lBooking.IsPreview) {
                    continue;
                }
                // With the all-accounts selection, offset bookings are skipped whatever the
                // ConsiderOffsetBookings setting says.
                if (ProgramInfo.SelectedBankAccount.ID < 0 && lBooking.IsOffsetBooking) {
                    continue;
                }
                if (ProgramSetting.ConsiderOffsetBookings == false && lBooking.IsOffsetBooking) {
                    continue;
                }

                // Regular bookings go into the regular totals and all others into the one-off
                // totals. Any kind other than Expenditure falls through to revenue, including
                // regular bookings of a third kind. Example: regular expenses 500, a one-off
                // expense of 50, regular revenue 2000 and one-off revenue 100 give TotalRevenue
                // 2100, TotalExpenditure 550 and, without carry-over, Remaining 1550.
                if (lBooking.IsRegular && lBooking.Kind == Booking.Expenditure) {
                    total_ex += Convert.ToDouble(lBooking.Amount);
                } else if (lBooking.IsRegular && lBooking.Kind == Booking.Revenue) {
                    total_r += Convert.ToDouble(lBooking.Amount);
                } else if (lBooking.Kind == Booking.Expenditure) {
                    expenditure += Convert.ToDouble(lBooking.Amount);
                } else {
                    revenue += Convert.ToDouble(lBooking.Amount);
                }
            }
            this.Revenue = revenue;
            this.Expenditure = expenditure;
            this.RegularExpenditure = total_ex;
            this.RegularRevenue = total_r;
            this.TotalRevenue = revenue + total_r;
            this.TotalExpenditure = expenditure + total_ex;
            // With carry-over enabled, Remaining is not taken from these totals. It is the balance
            // that GetMonthBankBalance returns for the selected account, month and year, with its
            // last argument set to true.
            if (ProgramSetting.ConsiderPreviousMonthProfit) {
                this.Remaining = Convert.ToDouble(ProgramInfo.GetMonthBankBalance(ProgramInfo.SelectedBankAccount, ProgramInfo.SelectedMonth, Convert.ToInt32(ProgramInfo.SelectedYear), true));
            } else {
                this.Remaining = (revenue + total_r) - (expenditure + total_ex);
            }
        }

        #region SwitchViews
        /// <summary>
        /// Recalculates on every switch to this view, but does not raise the ShowCarryOver
        /// notification the event handlers raise.
        /// </summary>
        public override void isSwitchToView() {
            this.Calculate();
        }
        #endregion
    }
}
