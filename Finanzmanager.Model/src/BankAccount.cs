/*
 * Models a bank account with a name, an opening balance and date, an owning user, flags for
 * default, balance and active state, and a notice. Setters call OnPropertyChanged, and the string
 * setters replace null with an empty string. Update overwrites this instance in place with another
 * BankAccount's values and then clears IsChanged, while the copy constructor builds a separate
 * instance. GetRuleCompareValue supplies Name for the comparison hook that ModelBase declares.
 */
using Finanzmanager.Model.Base;
using System;

namespace Finanzmanager.Model {
    public class BankAccount : ModelBase {
        #region Default Values

        private string _Name = string.Empty;
        private decimal _StartBalance = new decimal(0);
        private DateTime _StartDate = DateTime.Now;
        private User _User;
        private bool _IsDefault = false;
        private bool _IsBalance = false;
        private string _Notice = string.Empty;
        private bool _IsActive = true;

        #endregion

        /// <summary>
        /// A new account starts with ID -1 and IsChanged false, both set after the field
        /// initializers have run.
        /// </summary>
        public BankAccount() {
            ID = -1;
            IsChanged = false;
        }

        public BankAccount(BankAccount BankAccount) {
            _OnInitialize = true;
            ID = BankAccount.ID;
            Name = BankAccount.Name;
            User = BankAccount.User;
            Notice = BankAccount.Notice;
            IsActive = BankAccount.IsActive;
            StartDate = BankAccount.StartDate;
            IsDefault = BankAccount.IsDefault;
            IsBalance = BankAccount.IsBalance;
            StartBalance = BankAccount.StartBalance;
            _OnInitialize = false;
        }

        public string Name {
            get { return _Name; }
            set {
                if (value == null) { value = string.Empty; }
                _Name = value;
                OnPropertyChanged(nameof(Name));
            }
        }

        public decimal StartBalance {
            get { return _StartBalance; }
            set {
                _StartBalance = value;
                OnPropertyChanged(nameof(StartBalance));
            }
        }

        public DateTime StartDate {
            // The stored value is turned into a short date string and parsed back, which drops the
            // time of day. A value set with an afternoon time reads back at midnight of the same
            // day. Both steps use the current culture.
            get { return DateTime.Parse(_StartDate.ToShortDateString()); }
            set {
                _StartDate = value;
                OnPropertyChanged(nameof(StartDate));
            }
        }

        public User User {
            get { return _User; }
            set {
                _User = value;
                OnPropertyChanged(nameof(User));
            }
        }

        public bool IsDefault {
            get { return _IsDefault; }
            set {
                _IsDefault = value;
                OnPropertyChanged(nameof(IsDefault));
            }
        }

        public bool IsBalance {
            get { return _IsBalance; }
            set {
                _IsBalance = value;
                OnPropertyChanged(nameof(IsBalance));
            }
        }

        public string Notice {
            get { return _Notice; }
            set {
                if (value == null) { value = string.Empty; }
                _Notice = value;
                OnPropertyChanged(nameof(Notice));
            }
        }

        public bool IsActive {
            get { return _IsActive; }
            set {
                // Only a real change raises the notification, so assigning the current value again
                // does nothing.
                if (!_IsActive.Equals(value)) {
                    _IsActive = value;
                    OnPropertyChanged(nameof(IsActive));
                }
            }
        }

        public override string GetRuleCompareValue() {
            return Name;
        }

        /// <summary>
        /// Calls the base Update first, then throws InvalidCastException for any model that is not
        /// a BankAccount. User is taken by reference. IsChanged is cleared last, after all setters
        /// have run, so the account ends the update with IsChanged false whatever the setters did.
        /// </summary>
        public override void Update(ModelBase model) {
            base.Update(model);
            if (!(model is BankAccount)) { throw new InvalidCastException("Unable to update model because of type missmatch!"); }
            Name = ((BankAccount)model).Name;
            User = ((BankAccount)model).User;
            Notice = ((BankAccount)model).Notice;
            IsActive = ((BankAccount)model).IsActive;
            IsDefault = ((BankAccount)model).IsDefault;
            IsBalance = ((BankAccount)model).IsBalance;
            // Reading model.StartDate already strips the time of day, so only the date is carried
            // over.
            StartDate = ((BankAccount)model).StartDate;
            StartBalance = ((BankAccount)model).StartBalance;
            IsChanged = false;

        }
    }
}
