/*
 * Holds one stored account entry: a name, a login name, an e-mail, a password, a web address, a
 * note, an icon number and a category. Every string setter turns null into an empty string, and
 * every setter calls OnPropertyChanged with its property name. The copy constructor fills a new
 * instance from an existing one while the inherited _OnInitialize flag is raised.
 */
using Finanzmanager.Model.Base;


namespace Finanzmanager.Model {
    public class Account : ModelBase {
        #region Default Values

        private string _Name = string.Empty;
        private string _Benutzer = string.Empty;
        private string _EMail = string.Empty;
        private string _Passwort = string.Empty;
        private string _Webseite = string.Empty;
        private string _Notiz = string.Empty;
        /// <summary>
        /// Icon is a plain number with no range check here, and it defaults to 0.
        /// </summary>
        private int _Icon;
        /// <summary>
        /// Stays null until a category is assigned, while the string fields start out empty.
        /// </summary>
        private CategoryBase _Category;

        #endregion //Default Values

        public Account() { }

        /// <summary>
        /// Copies every field, ID included, through the property setters. Category is copied by
        /// reference, so both accounts point to the same category object.
        /// </summary>
        public Account(Account FMAccount) {
            _OnInitialize = true;
            ID = FMAccount.ID;
            Benutzer = FMAccount.Benutzer;
            EMail = FMAccount.EMail;
            Icon = FMAccount.Icon;
            Category = FMAccount.Category;
            Name = FMAccount.Name;
            Notiz = FMAccount.Notiz;
            Passwort = FMAccount.Passwort;
            Webseite = FMAccount.Webseite;
            // The flag is lowered only after the last setter, so every copied assignment runs
            // while it is true.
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

        public string Benutzer {
            get { return _Benutzer; }
            set {
                if (value == null) { value = string.Empty; }
                _Benutzer = value;
                OnPropertyChanged(nameof(Benutzer));
            }
        }

        public string EMail {
            get { return _EMail; }
            set {
                if (value == null) { value = string.Empty; }
                _EMail = value;
                OnPropertyChanged(nameof(EMail));
            }
        }

        public string Passwort {
            get { return _Passwort; }
            set {
                if (value == null) { value = string.Empty; }
                _Passwort = value;
                OnPropertyChanged(nameof(Passwort));
            }
        }

        public string Webseite {
            get { return _Webseite; }
            set {
                if (value == null) { value = string.Empty; }
                _Webseite = value;
                OnPropertyChanged(nameof(Webseite));
            }
        }

        public string Notiz {
            get { return _Notiz; }
            set {
                if (value == null) { value = string.Empty; }
                _Notiz = value;
                OnPropertyChanged(nameof(Notiz));
            }
        }

        public int Icon {
            get { return _Icon; }
            set {
                _Icon = value;
                OnPropertyChanged(nameof(Icon));
            }
        }

        public CategoryBase Category {
            get { return _Category; }
            set {
                _Category = value;
                OnPropertyChanged(nameof(Category));
            }
        }
    }
}
