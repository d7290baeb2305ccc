using BankAccountBalance = Finanzmanager.CustomTypes.BankAccountBalance;
using Finanzmanager.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace Finanzmanager.Repositories
{
    /// <summary>
    ///     <para>
    ///     Programmweite Informationen wie der aktuelle Benutzer und Nachrichten
    ///     </para>
    /// </summary>
    /// <Version>5.06</Version>
    /// <CreateDate>15.10.2012</CreateDate >
    public class ProgramInfo : INotifyPropertyChanged, IDisposable
    {
        public event PropertyChangedEventHandler PropertyChanged;
        private void OnPropertyChanged(string PropertyName)
        {
            // PropertyChanged is always raised on the UI thread. Calls from other threads are
            // re-posted asynchronously with BeginInvoke and return at once, so listeners see the
            // change later. This needs Application.Current to exist.
            if (Application.Current.Dispatcher.CheckAccess() == false)
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() => { OnPropertyChanged(PropertyName); }));
                return;
            }

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
        }

        #region Vars
        private string _SelectedYear = string.Empty;

        private List<string> _YearsInDatabase = new List<string>();
        public Dictionary<string, string> TranslatedBookingKinds { get; set; } = new Dictionary<string, string>();

        private List<Model.Booking> _AutoCompleteBookings = new List<Model.Booking>();
        private bool _IsApplicationOnStartup;
        private bool _IsBlockButtonEnabled = true;
        private List<User> _ProgramUser = new List<User>();
        private List<Model.Booking> _MonthBookings = new List<Model.Booking>();
        private List<Category> _Categories = new List<Category>();
        private List<RegularBooking> _RegularBookings = new List<RegularBooking>();
        private List<BookingTemplate> _BookingTemplates = new List<BookingTemplate>();
        private List<BankAccount> _BankAccounts = new List<BankAccount>();
        private List<BankAccountBalance> _BankAccountBalances = new List<BankAccountBalance>();
        private List<Tag> _Tags = new List<Tag>();

        private int _ReadProgress;
        private byte _SelectedMonth;
        private User _CurrentUser;

        private BankAccount _SelectedBankAccount;
        #endregion Vars

        #region Attribute

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt die Bewegungen für den aktuellen Monat im aktuellen Jahr
        ///     </para>
        /// </summary>
        /// <returns>Liefert die Liste der aktuellen Monatsbuchungen</returns>
        /// <value>Nichts</value>
        /// <Version>5.06</Version>
        /// <CreateDate>17.10.2012</CreateDate >
        public List<Model.Booking> MonthBookings
        {
            get => _MonthBookings;

            set
            {
                // This notifies only when the list is replaced. Adding to or removing from the
                // existing list raises nothing.
                _MonthBookings = value;

                OnPropertyChanged("MonthBookings");
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt eine Liste aller regelmäßigen Buchungen
        ///     </para>
        /// </summary>
        /// <returns>Liefert die Liste der regelmäßigen Buchungen</returns>
        /// <value>Nichts</value>
        /// <Version>5.06</Version>
        /// <CreateDate>07.11.2012</CreateDate >
        public List<RegularBooking> RegularBookings
        {
            get => _RegularBookings;

            set
            {
                _RegularBookings = value;

                OnPropertyChanged("RegularBookings");
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt den gerade angemeldeten Benutzer
        ///     </para>
        /// </summary>
        /// <returns>Liefert den aktuellen Benutzer</returns>
        /// <value>Nichts</value>
        /// <Version>5.06</Version>
        /// <CreateDate>15.10.2012</CreateDate >
        public User CurrentUser
        {
            get => _CurrentUser;

            set
            {
                // Balances are per user, so switching to a different ID empties the current list
                // in place. No notification is raised for the cleared list itself. The first call
                // compares against the placeholder user set in the constructor.
                if (CurrentUser.ID != value.ID) BankAccountBalances.Clear();

                _CurrentUser = value;

                OnPropertyChanged("CurrentUser");
            }
        }

        /// <summary>
        ///     <para>
        ///     Liste der möglichen Benutzer
        ///     </para>
        /// </summary>
        /// <returns>Liefert die Liste der möglichen Benutzer</returns>
        /// <value>Nichts</value>
        /// <Version>5.8.5</Version>
        /// <CreateDate>19.06.2013</CreateDate >
        public List<User> ProgramUser
        {
            get => _ProgramUser;

            set
            {
                // The list is swapped before CurrentUser is re-announced, so bindings resolve the
                // user against the new list.
                _ProgramUser = value;

                //Notwendig, damit erst die Liste ausgetauscht wird
                OnPropertyChanged("ProgramUser");

                //AutoLogin
                OnPropertyChanged("CurrentUser");
            }
        }

        /// <summary>
        ///     <para>
        ///     Prüfung ob gerade das Programm gestartet wird
        ///     </para>
        /// </summary>
        /// <returns>True wenn das Programm gerade geladen wird</returns>
        /// <value>Nichts</value>
        /// <Version>5.8.5</Version>
        /// <CreateDate>24.06.2013</CreateDate >
        public bool IsApplicationOnStartup
        {
            get => _IsApplicationOnStartup;

            set
            {
                // This property notifies only on an actual change. The other setters notify on
                // every assignment.
                if (!value.Equals(_IsApplicationOnStartup))
                {
                    _IsApplicationOnStartup = value;

                    OnPropertyChanged("IsApplicationOnStartup");
                }
            }
        }

        /// <summary>
        ///     <para>
        ///     Aktiviert oder deaktiviert den Block Button
        ///     </para>
        /// </summary>
        /// <returns>Liefert den Status des Buttons</returns>
        /// <value>True wenn aktiviert</value>
        /// <Version>10.01.2014 --->hier abgelegt--->08.01.2021</Version>
        public bool IsBlockButtonEnabled
        {
            get => _IsBlockButtonEnabled;

            set
            {
                _IsBlockButtonEnabled = value;

                OnPropertyChanged("IsBlockButtonEnabled");
            }
        }

        /// <summary>
        ///     <para>
        ///     Fortschritt beim Einlesen
        ///     </para>
        /// </summary>
        /// <returns>Fortschritt</returns>
        /// <value>Fortschritt</value>
        /// <Version>13.01.2014 --->hier abgelegt--->08.01.2021</Version>
        public int ReadProgress
        {
            get => _ReadProgress;

            set
            {
                _ReadProgress = value;

                OnPropertyChanged("ReadProgress");
            }
        }

        /// <summary>
        ///     <para>
        ///     Autovervollständigung der Buchungen (für den Autocomplettierer)
        ///     </para>
        /// </summary>
        /// <returns>Liste der Buchungen</returns>
        /// <value>Liste der Buchungen</value>
        /// <Version>5.03</Version >
        /// <CreateDate>16.01.2014 --->hier abgelegt--->08.01.2021</CreateDate >
        public List<Model.Booking> AutoCompleteBookings
        {
            get => _AutoCompleteBookings;

            set
            {
                _AutoCompleteBookings = value;

                OnPropertyChanged("AutoCompleteBookings");
            }
        }

        /// <summary>
        ///     <para>
        ///     Aktuell ausgewählter Monat
        ///     </para>
        /// </summary>
        /// <returns>Liefert den Monat</returns>
        /// <value>Monat</value>
        /// <Version>5.9</Version >
        /// <CreateDate>08.09.2013</CreateDate >
        public byte SelectedMonth
        {
            get
            {
                // Zero, the unset value, is treated as January and written back, so the getter
                // never returns 0.
                if (_SelectedMonth == 0) //Defaultwert
                    _SelectedMonth = 1;

                return _SelectedMonth;
            }

            set
            {
                _SelectedMonth = value;

                OnPropertyChanged("SelectedMonth");

                // MonthChanged runs synchronously on the caller's thread, while the
                // PropertyChanged above may still be queued for the UI thread.
                MonthChanged?.Invoke(this, new CustomTypes.EventArgs());
            }
        }

        /// <summary>
        ///     <para>
        ///     Aktuell ausgewähltes Jahr
        ///     </para>
        /// </summary>
        /// <returns>Liefert das Jahr</returns>
        /// <value>Jahr</value>
        /// <Version>5.9</Version >
        /// <CreateDate>08.09.2013</CreateDate >
        public string SelectedYear
        {
            get
            {
                // Empty or whitespace falls back to the current year as four digits. That value is
                // computed on each read and never stored.
                if (!string.IsNullOrWhiteSpace(_SelectedYear)) return _SelectedYear;

                return string.Format("{0:yyyy}", DateTime.Now);
            }

            set
            {
                // Null is ignored without notification. An empty string is stored, and the getter
                // then reports the current year.
                if (value != null)
                {
                    _SelectedYear = value;

                    OnPropertyChanged("SelectedYear");

                    YearChanged?.Invoke(this, new CustomTypes.EventArgs());
                }
            }
        }

        /// <summary>
        ///     <para>
        ///     Liste aller Jahre die in der Datenbank vorhanden sind
        ///     </para>
        /// </summary>
        /// <returns>Liefert alle Jahre</returns>
        /// <value>Jahre</value>
        /// <Version>6.1.27.899</Version >
        /// <CreateDate>09.07.2019 --->hier abgelegt--->08.01.2021</CreateDate >
        public List<string> YearsInDatabase
        {
            get => _YearsInDatabase;

            set
            {
                _YearsInDatabase = value;

                OnPropertyChanged("YearsInDatabase");
            }
        }

        /// <summary>
        ///     <para>
        ///     Liefert eine Liste mit untereinander hierachischen Kategorien. Die Liste der
        ///     Kategorien die angegeben werden muss in der Datenbank vorhanden sein.
        ///     </para>
        /// </summary>
        /// <returns>Liste der Kategorieen</returns>
        /// <value>Ohne</value>
        /// <Version>5.7</Version >
        /// <CreateDate>15.12.2012</CreateDate >
        public List<Category> HierarchicalCategories
        {
            get
            {
                var List = new List<Category>();

                // Only two levels are built: roots and their direct children. A category whose
                // parent is itself a child does not appear. The result is rebuilt on every read.
                foreach (var Parent in Categories.FindAll(lCategory => lCategory.Parent == null))
                {
                    List.Add(new Category(Parent));

                    foreach (var Category in Categories.FindAll(lCategory => lCategory.Parent != null && lCategory.Parent.ID == Parent.ID))
                        if (List.Last() != null)
                        {
                            List.Last().Children.Add(new Category(Category));

                            // Each child is pointed at the new parent object in this list, not at
                            // the entry in Categories.
                            List.Last().Children.Last().Parent = List.Last();
                        }
                }

                return List;
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt die Liste der Kategorien
        ///     </para>
        /// </summary>
        /// <returns>Liefert die Kategorieen des Benutzers</returns>
        /// <value>Keine</value>
        /// <Version>5.9</Version >
        /// <CreateDate>15.12.2012 --->hier abgelegt--->09.01.2021</CreateDate >
        public List<Category> Categories
        {
            get => _Categories;

            set
            {
                // List<T> compares by reference, so assigning the same instance after editing it
                // does not notify. Only a new list instance triggers the update.
                if (!_Categories.Equals(value))
                {
                    _Categories = value;

                    OnPropertyChanged("Categories");
                    // HierarchicalCategories is derived from Categories, so bindings to it must
                    // refresh as well.
                    OnPropertyChanged("HierarchicalCategories");
                }
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt die Liste der Buchungsvorlagen
        ///     </para>
        /// </summary>
        /// <returns>Liefert alle Buchungsvorlagen</returns>
        /// <value>Buchungsvorlagen</value>
        /// <Version>5.9</Version >
        /// <CreateDate>06.11.2012 --->hier abgelegt--->09.01.2021</CreateDate >
        public List<BookingTemplate> BookingTemplates
        {
            get => _BookingTemplates;

            set
            {
                _BookingTemplates = value;

                OnPropertyChanged("BookingTemplates");
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt die Bankkonten
        ///     </para>
        /// </summary>
        /// <returns>Liefert die Bankkonten</returns>
        /// <value>Keine</value>
        /// <Version>5.06</Version>
        /// <CreateDate>25.08.2012</CreateDate >
        public List<BankAccount> BankAccounts
        {
            get => _BankAccounts;

            set
            {
                _BankAccounts = value;

                OnPropertyChanged("BankAccounts");
            }
        }

        public List<BankAccountBalance> BankAccountBalances
        {
            get => _BankAccountBalances;
            set
            {
                _BankAccountBalances = value;

                OnPropertyChanged(nameof(BankAccountBalances));
                // CarryOverPrvMonth is derived from the balances, so it is re-announced with them.
                OnPropertyChanged(nameof(CarryOverPrvMonth));
            }
        }

        #region Sonstiges

        /// <summary>
        ///     <para>
        ///     Gibt den Buchungskonto das als Kassenkonto dient aus
        ///     </para>
        /// </summary>
        /// <returns>Das Kassenkonto</returns>
        /// <value>Keine</value>
        /// <Version>5.03</Version>
        /// <CreateDate>30.05.2013</CreateDate >
        public BankAccount BalanceAccount
        {
            get
            {
                if (BankAccounts != null && BankAccounts.Count > 0)
                    return BankAccounts.Find(lBankAccount => lBankAccount.IsBalance);

                return null;
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt den Übertrag aus dem Vormonat für das ausgewählte Bankkonto zurück
        ///     </para>
        /// </summary>
        /// <returns>Der Übertrag</returns>
        /// <value>Keine</value>
        /// <Version>5.05</Version>
        /// <CreateDate>09.08.2013</CreateDate>
        public decimal CarryOverPrvMonth
        {
            get
            {
                decimal CarryOver = new decimal();

                // The month must be in the range 1 to 12 and the year must parse as an integer, or
                // this constructor throws. DateTime handles the year rollover. For example, month
                // 1 of year N becomes month 12 of year N-1, and that month/year pair is the one
                // looked up.
                var PrevMonth = new DateTime(int.Parse(SelectedYear), SelectedMonth, 1);
                PrevMonth = PrevMonth.AddMonths(-1);

                // The lock only guards against other code that locks the same list instance.
                // Replacing the list through the setter gives later callers a different lock
                // object.
                lock (BankAccountBalances)
                {
                    if (SelectedBankAccount != null && BankAccountBalances != null && BankAccountBalances.Count > 0)
                    {
                        var Balance = BankAccountBalances.Find(lBankAccountBalance => lBankAccountBalance.BankAccountID == SelectedBankAccount.ID && lBankAccountBalance.Month == PrevMonth.Month && lBankAccountBalance.Year == PrevMonth.Year);
                        if (Balance != null)
                            CarryOver = Balance.Balance;
                    }
                }

                return CarryOver;
            }
        }

        /// <summary>
        ///     <para>
        ///     Gibt den angeklickten Bankakonto zurück
        ///     </para>
        /// </summary>
        /// <returns>Das Bankkonto</returns>
        /// <value>Keine</value>
        /// <Version>5.9</Version>
        /// <CreateDate>29.09.2013</CreateDate >
        public BankAccount SelectedBankAccount
        {
            get => _SelectedBankAccount;
            set
            {
                // Null always passes, so setting null again still notifies. A non-null value
                // notifies only when Equals reports a different account.
                if (value != null && !value.Equals(_SelectedBankAccount) || value == null)
                {
                    _SelectedBankAccount = value;

                    OnPropertyChanged(nameof(SelectedBankAccount));
                    // The carry-over depends on the selected account.
                    OnPropertyChanged(nameof(CarryOverPrvMonth));
                }
            }
        }
        #endregion Sonstiges

        /// <summary>
        ///     <para>
        ///     Gibt oder setzt die Markierungen
        ///     </para>
        /// </summary>
        /// <returns>Liste der Markierungen</returns>
        /// <value>Liste der Markierungen</value>
        /// <Version>5.05</Version >
        /// <CreateDate>27.07.2013</CreateDate >
        public List<Tag> Tags
        {
            get => _Tags;

            set
            {
                _Tags = value;
                OnPropertyChanged("Tags");
            }
        }
        #endregion Attribute

        #region Public
        #region Events
        /// <summary>
        ///     <para>
        ///     Ein Event bei Änderung des Monats
        ///     </para>
        /// </summary>
        /// <returns>Keine</returns>
        /// <value>Keine</value>
        /// <Version>5.01</Version>
        /// <CreateDate>25.08.2012</CreateDate >
        public event EventHandler MonthChanged;

        /// <summary>
        ///     <para>
        ///     Ein Event bei der Änderung des Jahres
        ///     </para>
        /// </summary>
        /// <returns>nichts</returns>
        /// <value>Nichts</value>
        /// <Version>5.01</Version>
        /// <CreateDate>25.08.2012</CreateDate >
        public event EventHandler YearChanged;

        /// <summary>
        ///     <para>
        ///     Tritt ein, wenn eine Repository-Klasse aktualisiert wurde
        ///     </para>
        /// </summary>
        /// <returns>Keine</returns>
        /// <value>Keine</value>
        /// <Version>5.04</Version>
        /// <CreateDate>02.11.2012</CreateDate >
        public event EventHandler RepositoryUpdated;

        /// <summary>
        ///     <para>
        ///     Meldet die Änderung an den Klassen-Daten
        ///     </para>
        /// </summary>
        /// <returns>Keine</returns>
        /// <Version>5.04</Version>
        /// <CreateDate>02.11.2012</CreateDate >
        public void ReportThatRepositoryIsUpdated()
        {
            // Raised synchronously on the caller's thread, without the dispatcher marshalling used
            // for property notifications.
            RepositoryUpdated?.Invoke(this, new CustomTypes.EventArgs());
        }
        #endregion Events
        #region Methode
        #region Bankkonten

        /// <summary>
        ///     <para>
        ///     Kontostand eines Bankkontos für einen Monat
        ///     </para>
        /// </summary>
        /// <returns>Den Kontostand</returns>
        /// <value>Keine</value>
        /// <Version>5.07</Version>
        /// <CreateDate>29.10.2013</CreateDate>
        public decimal GetMonthBankBalance(BankAccount BankAccount, byte Month, int Year, bool DoNotIgnoreBalance = false)
        {
            lock (BankAccountBalances)
            {
                if (BankAccountBalances != null && BankAccountBalances.Count > 0 && BankAccount != null)
                {
                    // The account flagged IsBalance reports zero unless DoNotIgnoreBalance is
                    // true.
                    if (BankAccount.IsBalance && DoNotIgnoreBalance == false)
                        return decimal.Zero;

                    var Balance = BankAccountBalances.Find(lBankAccountBalance => lBankAccountBalance.BankAccountID == BankAccount.ID && lBankAccountBalance.Month == Month && lBankAccountBalance.Year == Year);

                    if (Balance != null)
                        return Balance.Balance;
                }
            }

            // Zero is also returned when there is no list, no account or no matching month. A
            // caller cannot tell this apart from a stored balance of zero.
            return decimal.Zero;
        }
        #endregion Bankkonten

        /// <summary>
        ///     <para>
        ///     Setzt Jahr und Monat gemeinsam
        ///     </para>
        /// </summary>
        /// <Version>5.8.5</Version>
        /// <CreateDate>19.06.2013</CreateDate >
        public void ChangeYearAndMonth(int Year, int Month)
        {
            // The backing fields are written directly, bypassing the setters. This way only one
            // MonthChanged is raised for both values, and YearChanged is not raised here. The cast
            // does not check range: 256 becomes 0, which the SelectedMonth getter reports as 1.
            _SelectedYear = Year.ToString();
            _SelectedMonth = (byte)Month;

            OnPropertyChanged("SelectedYear");
            OnPropertyChanged("SelectedMonth");

            // Handlers see both the new year and the new month, because the fields were set before
            // this event.
            MonthChanged?.Invoke(this, new System.EventArgs());
        }
        #endregion Methoden

        public ProgramInfo()
        {
            // A placeholder user, so that CurrentUser's getter and setter never see null before
            // the first login.
            _CurrentUser = new User { Name = "No User" };
        }
        #endregion Public

        #region Dispose

        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
            }

            disposedValue = true;
        }

        // Dieser Code wird hinzugefügt, um das verworfene Muster korrekt zu implementieren.
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(bool disposing) Bereinigungscode ein.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion Dispose
    }
}
