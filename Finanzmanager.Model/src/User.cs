using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
    /// <summary>
    /// A login user with name, password and display options.
    /// </summary>
    public class User : ModelBase
    {
        #region "Member"

        private bool _isDefault;
        private string _Name = string.Empty;
        private string _Password = string.Empty;
        /// <summary>
        /// New users hide the private data by default.
        /// </summary>
        private bool _HideMyData = true;

        #endregion

        #region "Constructors"

      /// <summary>
      /// This constructor does not chain to a base constructor explicitly, so the field
      /// initialisers of ModelBase still run first.
      /// </summary>
      public User()
      {
         // A new user starts with ID -2, so it never falls into the ID 0 Guid comparison of
         // Equals.
         ID = -2;
         // Setting the ID above records a change; it is cleared so a new user starts unchanged.
         IsChanged = false;
      }

      #endregion

        #region "Properties"

        /// <summary>
        /// Der Anmeldename des Benutzers.
        /// </summary>
        public string Name
        {
            get { return _Name; }
            set
            {
                // Die Datenbank erwartet einen nicht Null Wert. Das NotNull(default ='') wird von Entity Framework nicht erfüllt.
                if (value == null) value = string.Empty;
                _Name = value;
                OnPropertyChanged("Name");
            }
        }
        /// <summary>
        /// Das Passwort des Benutzers.
        /// </summary>
        public string Password
        {
            get { return _Password; }
            set
            {
                // Die Datenbank erwartet einen nicht Null Wert. Das NotNull(default ='') wird von Entity Framework nicht erfüllt.
                if (value == null) value = string.Empty;
                _Password = value;
                OnPropertyChanged("Password");
            }
        }
        /// <summary>
        /// Ist der Benutzer die Defaultanmeldung ?
        /// </summary>
        public bool isDefault
        {
            get { return _isDefault; }
            set
            {
                _isDefault = value;
                OnPropertyChanged("isDefault");
            }
        }

        /// <summary>
        /// Swtich der anzeigt, das Daten meiner privaten Systeme ausegblendet werden sollen.
        /// </summary>
        public bool HideMyData
        {
            get { return _HideMyData; }
            set
            {
                _HideMyData = value;
                OnPropertyChanged("HideMyData");
            }
        }

        #endregion

        #region "Methodes"

        /// <summary>
        /// Rules compare users by their login name.
        /// </summary>
        public override string GetRuleCompareValue()
        {
            return Name;
        }
        #endregion
    }
}
