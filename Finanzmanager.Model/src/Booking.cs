/*
 * Models a single booking: amount, date, kind, purpose, notice, category, bank account and offset
 * bank account, tags and optional split entries. Several values are worked out on each read rather
 * than stored, such as the signed amount, display color, translated kind, validity and the
 * disabled-account flag. For that reason, setters also call OnPropertyChanged for the derived
 * names that depend on them. Validation runs two ways: IsValid applies the rules in CheckIsValid,
 * and the IDataErrorInfo indexer asks the DevExpress helper for attribute-based errors per
 * property. The copy constructor builds a new instance, while RefreshObject overwrites an existing
 * one in place.
 */
using DevExpress.Mvvm;
using Finanzmanager.Model.Base;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System;
using System.Windows.Media;

namespace Finanzmanager.Model {
    public class Booking : ModelBase, IDataErrorInfo {
        #region Default Values

        private string _Purpose = string.Empty;
        private DateTime _Date;
        private decimal _Amount = 0.0m;
        private string _FullCategoryName = string.Empty;
        private string _Notice = string.Empty;
        private int _RegularBookingID = -1;
        private string _Kind = string.Empty;
        private string _KindTranslated = string.Empty;
        private int _DocumentID = 0;
        private Color _Color = Colors.Black;
        private string _UniqueID = string.Empty;
        /// <summary>
        /// Maps a kind to the color shown for it. When the current Kind has an entry, Color returns
        /// that entry instead of _Color.
        /// </summary>
        private Dictionary<string, Color> _BookingColors = new Dictionary<string, Color>();
        private List<SplitBookingEntry> _SplitEntries = new List<SplitBookingEntry>();
        private bool _IsOffsetBooking;
        private int _OffsetBookingID = 0;
        private bool _IsPreview;
        private bool _IsSplitBooking;
        private Dictionary<string, string> _TranslatedKinds = new Dictionary<string, string>();
        private BankAccount _OffsetBankAccount;
        private BankAccount _BankAccount;
        private Category _Category;
        private User _User;
        private List<Tag> _Tags = new List<Tag>();

        #endregion //Default Values

        public static readonly string Revenue = "Einnahmen";
        public static readonly string Expenditure = "Ausgabe";

        #region Constructors

        public Booking() {
            TranslatedKinds = new Dictionary<string, string>();
        }

        public Booking(Dictionary<string, string> TranslatedKinds) {
            this.TranslatedKinds = TranslatedKinds;
        }

        /// <summary>
        /// Chains to the dictionary constructor, so the copy shares the source's TranslatedKinds
        /// object. Tags, Category, User and both bank accounts are shared by reference too, while
        /// split entries are duplicated one by one. BookingColors is not carried over; instead,
        /// Color = Booking.Color stores the source's effective color in _Color.
        /// </summary>
        public Booking(Booking Booking) : this(Booking.TranslatedKinds) {
            _OnInitialize = true;
            ID = Booking.ID;
            Date = Booking.Date;
            Kind = Booking.Kind;
            Color = Booking.Color;
            Amount = Booking.Amount;
            Notice = Booking.Notice;
            Purpose = Booking.Purpose;
            UniqueID = Booking.UniqueID;
            IsPreview = Booking.IsPreview;
            DocumentID = Booking.DocumentID;
            KindTranslated = Booking.KindTranslated;
            IsSplitBooking = Booking.IsSplitBooking;
            IsOffsetBooking = Booking.IsOffsetBooking;
            OffsetBookingID = Booking.OffsetBookingID;
            RegularBookingID = Booking.RegularBookingID;
            User = Booking.User;
            Tags = Booking.Tags;
            Category = Booking.Category;
            BankAccount = Booking.BankAccount;
            OffsetBankAccount = Booking.OffsetBankAccount;
            // Entries are added to the existing list rather than through the SplitEntries setter,
            // so Amount keeps the copied value and is not recomputed.
            Booking.SplitEntries.ForEach(lSplitEntry => SplitEntries.Add(new SplitBookingEntry(lSplitEntry)));
            _OnInitialize = false;
        }

        #endregion //Constructors

        public Dictionary<string, string> TranslatedKinds {
            get { return _TranslatedKinds; }
            set {
                _TranslatedKinds = value;
                OnPropertyChanged(nameof(TranslatedKinds));
                OnPropertyChanged(nameof(KindTranslated));
            }
        }

        public Dictionary<string, Color> BookingColors {
            get { return _BookingColors; }
            set {
                _BookingColors = value;
                OnPropertyChanged(nameof(BookingColors));
                OnPropertyChanged(nameof(Color));
                OnPropertyChanged(nameof(SolidColorBrush));
            }
        }

        /// <summary>
        /// Returns the color mapped to Kind when BookingColors has one, and otherwise the stored
        /// _Color. If a kind is mapped to red, a booking of that kind reads red whatever was
        /// assigned.
        /// </summary>
        public Color Color {
            get {
                if (BookingColors == null || !BookingColors.ContainsKey(Kind)) {
                    return _Color;
                }
                return BookingColors[Kind];
            }
            set {
                _Color = value;
                OnPropertyChanged(nameof(Color));
                OnPropertyChanged(nameof(SolidColorBrush));
            }
        }

        public SolidColorBrush SolidColorBrush => new SolidColorBrush(Color);

        public string Purpose {
            get { return _Purpose; }
            set {
                if (value == null) { value = string.Empty; }
                _Purpose = value;
                OnPropertyChanged(nameof(Purpose));
            }
        }

        public DateTime Date {
            get { return _Date; }
            set {
                _Date = value;
                OnPropertyChanged(nameof(Date));
            }
        }

        /// <summary>
        /// The setter does not enforce this range. It takes effect only through the IDataErrorInfo
        /// indexer, which reports the message for values outside 0 to 1,000,000,000.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Range(0, 1000000000, ErrorMessage = "Nur positive Beträge sind erlaubt!")]
        public decimal Amount {
            get { return _Amount; }
            set {
                _Amount = value;
                OnPropertyChanged(nameof(Amount));
                OnPropertyChanged(nameof(AmountWithSign));
            }
        }

        /// <summary>
        /// With Amount 25 and Kind equal to Kind_Expenditure, this returns -25. Any other kind, or
        /// an Amount of 0, returns Amount unchanged.
        /// </summary>
        public decimal AmountWithSign {
            get {
                if (!string.IsNullOrEmpty(Kind) && Kind == Kind_Expenditure && Amount > 0) {
                    return Amount * -1;
                }
                return Amount;
            }
        }

        public string Notice {
            get { return _Notice; }
            set {
                if (value == null) { value = string.Empty; }
                // _HasToRemoveLineFeeds starts true, and RemoveLineFeeds clears it on every path.
                // As a result, only the first assignment is normalized, even when that value is
                // empty, and later notices are stored as given.
                if (_HasToRemoveLineFeeds) {
                    value = RemoveLineFeeds(value);
                }
                _Notice = value;
                OnPropertyChanged(nameof(Notice));
            }
        }

        public string Kind {
            get { return _Kind; }
            set {
                _Kind = value;
                OnPropertyChanged(nameof(Kind));
                OnPropertyChanged(nameof(Color));
                OnPropertyChanged(nameof(KindTranslated));
                OnPropertyChanged(nameof(SolidColorBrush));
                OnPropertyChanged(nameof(UniqueID));
                OnPropertyChanged(nameof(AmountWithSign));
            }
        }

        /// <summary>
        /// The dictionary wins: when TranslatedKinds contains Kind, the getter overwrites
        /// _KindTranslated with that text. A value set directly therefore sticks only for kinds
        /// missing from the dictionary.
        /// </summary>
        public string KindTranslated {
            get {
                if (TranslatedKinds != null && TranslatedKinds.ContainsKey(Kind)) {
                    _KindTranslated = TranslatedKinds[Kind];
                }
                return _KindTranslated;
            }
            set {
                _KindTranslated = value;
                OnPropertyChanged(nameof(KindTranslated));
            }
        }

        public byte Month => Convert.ToByte(Date.Month);

        /// <summary>
        /// A RegularBooking instance returns its own ID and ignores the stored field. Other
        /// bookings return the stored value, which is -1 by default.
        /// </summary>
        public int RegularBookingID {
            get {
                if (this is RegularBooking) { return ID; }
                return _RegularBookingID;
            }
            set {
                _RegularBookingID = value;
                OnPropertyChanged(nameof(RegularBookingID));
            }
        }

        public int Year => Date.Year;

        public int DocumentID {
            get { return _DocumentID; }
            set {
                _DocumentID = value;
                OnPropertyChanged(nameof(DocumentID));
            }
        }

        public string UniqueID {
            get { return _UniqueID; }
            set {
                _UniqueID = value;
                OnPropertyChanged(nameof(UniqueID));
            }
        }

        /// <summary>
        /// A booking counts as not regular with the default RegularBookingID of -1, and also with
        /// 0.
        /// </summary>
        public bool IsRegular {
            get {
                if (RegularBookingID > 0) { return true; }
                return false;
            }
        }

        public bool HasDocument {
            get {
                if (DocumentID > 0) { return true; }
                return false;
            }
        }

        public bool IsOffsetBooking {
            get { return _IsOffsetBooking; }
            set {
                _IsOffsetBooking = value;
                OnPropertyChanged(nameof(IsOffsetBooking));
            }
        }

        public int OffsetBookingID {
            get { return _OffsetBookingID; }
            set {
                _OffsetBookingID = value;
                OnPropertyChanged(nameof(OffsetBookingID));
            }
        }

        public bool IsValid => CheckIsValid();

        public BankAccount OffsetBankAccount {
            get { return _OffsetBankAccount; }
            set {
                _OffsetBankAccount = value;
                OnPropertyChanged(nameof(OffsetBankAccount));
                OnPropertyChanged(nameof(RefersToDisabledBankAccount));
            }
        }

        public BankAccount BankAccount {
            get { return _BankAccount; }
            set {
                _BankAccount = value;
                OnPropertyChanged(nameof(BankAccount));
                OnPropertyChanged(nameof(RefersToDisabledBankAccount));
            }
        }

        public User User {
            get { return _User; }
            set {
                _User = value;
                OnPropertyChanged(nameof(User));
            }
        }

        public Category Category {
            get { return _Category; }
            set {
                _Category = value;
                OnPropertyChanged(nameof(Category));
            }
        }

        public bool IsPreview {
            get { return _IsPreview; }
            set {
                _IsPreview = value;
                OnPropertyChanged(nameof(IsPreview));
            }
        }

        public bool IsSplitBooking {
            get { return _IsSplitBooking; }
            set {
                _IsSplitBooking = value;
                OnPropertyChanged(nameof(IsSplitBooking));
            }
        }

        public List<SplitBookingEntry> SplitEntries {
            get { return _SplitEntries; }
            set {
                _SplitEntries = value;
                OnPropertyChanged(nameof(SplitEntries));
                // For a split booking, assigning the list recomputes Amount as the sum of the
                // entries, so entries of 10 and 15.50 give 25.50. IsSplitBooking must already be
                // true for the sum to happen.
                if (_SplitEntries != null && IsSplitBooking) {
                    Amount = _SplitEntries.Sum(lSplitBookingEntry => lSplitBookingEntry.Amount);
                }
            }
        }

        public bool RefersToDisabledBankAccount => HasReferenceToDisabledBankAccount();

        public List<Tag> Tags {
            get { return _Tags; }
            set {
                _Tags = value;
                OnPropertyChanged(nameof(Tags));
            }
        }

        #region Utility Functions & Methods

        /// <summary>
        /// A negative Amount fails at once. A normal booking then needs a Category with a positive
        /// ID. A split booking needs at least one entry, and no entry may report errors; it needs
        /// no category. An offset booking fails when only the offset account is set, or when both
        /// accounts carry the same ID.
        /// </summary>
        private bool CheckIsValid() {
            var Valid = true;
            if (Amount < 0) {
                return false;
            }
            if (!IsSplitBooking) {
                if (Category == null || Category.ID <= 0) { Valid = false; }
            }
            if (IsSplitBooking) {
                if (SplitEntries == null || SplitEntries.Count <= 0) { Valid = false; }
            }
            if (IsSplitBooking && SplitEntries != null && SplitEntries.Count > 0) {
                SplitEntries.ForEach(lObject => {
                    if (lObject.GetErrors.Count > 0) {
                        Valid = false;
                    }
                });
            }
            if (IsOffsetBooking) {
                if (BankAccount == null && OffsetBankAccount != null) { Valid = false; }
                if (BankAccount != null && OffsetBankAccount != null) {
                    if (OffsetBankAccount.ID == BankAccount.ID) {
                        Valid = false;
                    }
                }
            }
            return Valid;
        }

        /// <summary>
        /// True when any referenced account has IsActive false. An active account with an inactive
        /// offset account gives true, while two active accounts, or no accounts at all, give false.
        /// </summary>
        private bool HasReferenceToDisabledBankAccount() {
            if (BankAccount == null && OffsetBankAccount == null) {
                return false;
            }
            if (BankAccount != null && !BankAccount.IsActive && OffsetBankAccount == null) {
                return true;
            }
            if ((BankAccount != null && !BankAccount.IsActive) || (OffsetBankAccount != null && !OffsetBankAccount.IsActive)) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Joins ID and purpose with '#', for example 7#Rent.
        /// </summary>
        public override string ToString() {
            return $"{ID}#{Purpose}";
        }

        private bool _HasToRemoveLineFeeds = true;
        /// <summary>
        /// Rewrites every line break to Environment.NewLine: a lone \n or a \r\n pair each become
        /// one NewLine, and other characters are copied. For a\r\nb, the \r is appended first; the
        /// \n then removes it and appends NewLine, giving a, NewLine, b. Empty or whitespace-only
        /// input is returned unchanged.
        /// </summary>
        public string RemoveLineFeeds(string Value) {
            if (string.IsNullOrEmpty(Value) || string.IsNullOrWhiteSpace(Value)) {
                _HasToRemoveLineFeeds = false;
                return Value;
            }
            if (Value.LastIndexOf("\n") >= 0 || Value.LastIndexOf(Environment.NewLine) >= 0) {
                var TempArray = Value.ToCharArray();
                var Result = string.Empty;
                for (int i = 0; i <= TempArray.Count() - 1; i++) {
                    if (TempArray[i] == '\n') {
                        if ((i - 1) >= 0) {
                            if (TempArray[i - 1] != '\r') {
                                Result += Environment.NewLine;
                            } else {
                                // The previous character was '\r' and was already appended, so it
                                // is dropped before NewLine to avoid a doubled carriage return.
                                Result = Result.Substring(0, Result.Length - 1);
                                Result += Environment.NewLine;
                            }
                        } else {
                            Result += Environment.NewLine;
                        }
                    } else {
                        Result += TempArray[i].ToString();
                    }
                }
                Value = Result;
            }
            _HasToRemoveLineFeeds = false;
            return Value;
        }

        /// <summary>
        /// Overwrites this booking in place, using the same setters as the copy constructor but
        /// without the _OnInitialize bracket. IsSplitBooking is assigned before SplitEntries so the
        /// split setter can recompute Amount. TranslatedKinds, BookingColors and Color are not
        /// copied. The closing notifications cover derived values that no setter raises.
        /// </summary>
        public virtual void RefreshObject(Booking Booking) {
            ID = Booking.ID;
            Date = Booking.Date;
            Kind = Booking.Kind;
            Amount = Booking.Amount;
            Notice = Booking.Notice;
            Purpose = Booking.Purpose;
            UniqueID = Booking.UniqueID;
            IsPreview = Booking.IsPreview;
            DocumentID = Booking.DocumentID;
            KindTranslated = Booking.KindTranslated;
            IsSplitBooking = Booking.IsSplitBooking;
            IsOffsetBooking = Booking.IsOffsetBooking;
            OffsetBookingID = Booking.OffsetBookingID;
            RegularBookingID = Booking.RegularBookingID;
            User = Booking.User;
            Tags = Booking.Tags;
            Category = Booking.Category;
            BankAccount = Booking.BankAccount;
            OffsetBankAccount = Booking.OffsetBankAccount;
            var Splits = new List<SplitBookingEntry>();
            Booking.SplitEntries.ForEach(lSplitEntry => Splits.Add(new SplitBookingEntry(lSplitEntry)));
            SplitEntries = Splits;
            OnPropertyChanged(nameof(HasDocument));
            OnPropertyChanged(nameof(IsRegular));
            OnPropertyChanged(nameof(Booking));
            OnPropertyChanged(nameof(IsValid));
            OnPropertyChanged(nameof(Month));
            OnPropertyChanged(nameof(Year));
        }

        #endregion

        public string Error => string.Empty;

        /// <summary>
        /// DevExpress's IDataErrorInfoHelper evaluates the validation attributes of the named
        /// property, such as the Range on Amount, and returns their message.
        /// </summary>
        public string this[string columnName] => IDataErrorInfoHelper.GetErrorText(this, columnName);
    }
}
