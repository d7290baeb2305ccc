/*
 * Holds the user's search criteria: a date range, a keyword, and flags for which booking fields,
 * categories and bank accounts to search. Each setter raises PropertyChanged, first moving to the
 * UI dispatcher thread when called from another thread, so that bindings can update. Setting
 * Keyword also derives KeywordInternal, a regular-expression form of the keyword.
 */
using System;
using System.Windows;
using System.ComponentModel;

namespace Finanzmanager.CustomTypes
{
    public class SearchOptions : System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// The range defaults to 1 January of the current year up to the moment the object is
        /// created.
        /// </summary>
        private DateTime _From = new DateTime(DateTime.Now.Year, 1, 1);
        private DateTime _Until = DateTime.Now;
        private string _Keyword = string.Empty;
        private bool _IncludeDate = true;
        private bool _IncludeKind = true;
        private bool _IncludeAmount = true;
        private bool _IncludeCategory = true;
        private bool _IncludePurpose = true;
        private bool _IncludeNotice = true;
        private bool _IncludeBankAccount = true;
        private bool _IncludeTags = true;
        private bool _IncludeAllAllowedUser = true;
        private bool _IgnoreFormUntil = false;

        /// <summary>
        /// Inside this namespace List&lt;int&gt; is the custom list, created here without ToString
        /// joining; adding or removing IDs in place raises no PropertyChanged, only assigning a new
        /// list does.
        /// </summary>
        private List<int> _ConsiderCategories = new List<int>();
        private List<int> _ConsiderBankAccounts = new List<int>();

        //Interfaces
        #region INotifyPropertyChanged Members

        private void OnPropertyChanged (string PropertyName)
        {

            //Befindet wir uns im WorkingThread, so verschieben wir die Aufgabe in den Hauptthread
            if (!System.Windows.Application.Current.Dispatcher.CheckAccess())
            {
                // BeginInvoke queues the same call on the UI thread and returns at once, so
                // listeners may be notified after the setter has returned; Application.Current
                // must exist for the access check above.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(new System.Action(() => { this.OnPropertyChanged(PropertyName); }));
                return;

            }

            if (this.PropertyChanged != null)
                this.PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
        }

        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        //Eigenschaften

        public bool IgnoreFormUntil
        {
            get
            {
                return this._IgnoreFormUntil;
            }
            set
            {
                this._IgnoreFormUntil = value;
                this.OnPropertyChanged("IgnoreFormUntil");
            }
        }

        public System.DateTime From
        {
            get
            {
                // Formatting to a short date string and parsing it back drops the time of day, so
                // a From of 15 March 14:30 reads as 15 March 00:00; both steps use the current
                // culture.
                return System.DateTime.Parse(this._From.ToShortDateString());
            }
            set
            {
                this._From = value;
                this.OnPropertyChanged("From");
            }
        }

        /// <summary>
        /// Enddatum des Suchzeitraumes
        /// </summary>
        public System.DateTime Until
        {
            get
            {
                // Same trimming as From: the stored value keeps its time, but the getter returns
                // midnight of that day.
                return System.DateTime.Parse(this._Until.ToShortDateString());
            }
            set
            {
                this._Until = value;
                this.OnPropertyChanged("Until");
            }
        }

        public string Keyword
        {
            get
            {
                return this._Keyword;
            }
            set
            {
                this._Keyword = value;
                // KeywordInternal is recomputed on each assignment; until the first one it is null
                // even though Keyword starts empty. A null value would fail in PrepareKeyword,
                // which calls StartsWith on it.
                this.KeywordInternal = PrepareKeyword(value);
                this.OnPropertyChanged("Keyword");
            }
        }

        private String PrepareKeyword(String keyword)
        {
            // A keyword starting with regex= in any letter case counts as a ready-made pattern;
            // Replace then removes each lowercase regex= occurrence, e.g. "regex=^Rent" becomes
            // "^Rent".
            if (keyword.StartsWith("regex=", StringComparison.InvariantCultureIgnoreCase))
            {
                return keyword.Replace("regex=", "");
            }

            String lastChar = null;
            String queryString = String.Empty;
            foreach (Char c in keyword)
            {
                if ("*" == c.ToString())
                {
                    // A star becomes the wildcard .* only at the start or after a letter or digit;
                    // otherwise it is dropped. Examples: "ab*" gives "ab.*", "*x" gives ".*x",
                    // "a**" gives "a.*" because the second star follows a star, and "-*" gives
                    // "-".
                    if ((lastChar == null) || System.Text.RegularExpressions.Regex.IsMatch(lastChar, "[a-zA-Z]|[0-9]"))
                    {
                        queryString = String.Format("{0}.{1}", queryString, c);
                    }
                }
                else
                {
                    // Every other character, regex metacharacters included, is copied unchanged.
                    queryString = String.Format("{0}{1}", queryString, c);
                }

                lastChar = c.ToString();
            }

            return queryString;
        }

        public String KeywordInternal { get; set; }

        public bool IncludeDate
        {
            get
            {
                return this._IncludeDate;
            }
            set
            {
                this._IncludeDate = value;
                this.OnPropertyChanged("IncludeDate");
            }
        }

        public bool IncludeBankAccount
        {
            get
            {
                return this._IncludeBankAccount;
            }
            set
            {
                this._IncludeBankAccount = value;
                this.OnPropertyChanged("IncludeBankAccount");
            }
        }

        public bool IncludeKind
        {
            get
            {
                return this._IncludeKind;
            }
            set
            {
                this._IncludeKind = value;
                this.OnPropertyChanged("IncludeKind");
            }
        }
        public bool IncludeAmount
        {
            get
            {
                return this._IncludeAmount;
            }
            set
            {
                this._IncludeAmount = value;
                this.OnPropertyChanged("IncludeAmount");
            }
        }

        public bool IncludeCategory
        {
            get
            {
                return this._IncludeCategory;
            }
            set
            {
                this._IncludeCategory = value;
                this.OnPropertyChanged("IncludeCategory");
            }
        }

        public bool IncludePurpose
        {
            get
            {
                return this._IncludePurpose;
            }
            set
            {
                this._IncludePurpose = value;
                this.OnPropertyChanged("IncludePurpose");
            }
        }

        public bool IncludeNotice
        {
            get
            {
                return this._IncludeNotice;
            }
            set
            {
                this._IncludeNotice = value;
                this.OnPropertyChanged("IncludeNotice");
            }
        }

        public bool IncludeAllAllowedUser
        {
            get
            {
                return this._IncludeAllAllowedUser;
            }
            set
            {
                this._IncludeAllAllowedUser = value;
                this.OnPropertyChanged("IncludeAllAllowedUser");
            }
        }

        public bool IncludeTags
        {
            get
            {
                return this._IncludeTags;
            }
            set
            {
                this._IncludeTags = value;
                this.OnPropertyChanged("IncludeTags");
            }
        }

        public List<int> ConsiderCategories
        {
            get
            {
                return this._ConsiderCategories;
            }
            set
            {
                this._ConsiderCategories = value;
                this.OnPropertyChanged("ConsiderCategories");
            }
        }

        public List<int> ConsiderBankAccounts
        {
            get
            {
                return this._ConsiderBankAccounts;
            }
            set
            {
                this._ConsiderBankAccounts = value;
                this.OnPropertyChanged("ConsiderBankAccounts");
            }
        }
    }
}
