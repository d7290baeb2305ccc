using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
    /// <summary>
    /// A folder with a name, a path and a local mapping; every text field stores an empty string
    /// instead of null.
    /// </summary>
    public class VirtualFolder : ModelBase
    {
        #region "Member"

        private string _LocalMapping = string.Empty;
        private string _Name = string.Empty;
        private string _Path = string.Empty;

        #endregion

        #region "Constructors"

      /// <summary>
      /// All three text fields start as empty strings so they are never null even if no setter
      /// runs.
      /// </summary>
      public VirtualFolder()
         : base()
      { }

      #endregion

        #region "Properties"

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

        public string Path
        {
            get { return _Path; }
            set
            {
                // Die Datenbank erwartet einen nicht Null Wert. Das NotNull(default ='') wird von Entity Framework nicht erfüllt.
                if (value == null) value = string.Empty;
                _Path = value;
                OnPropertyChanged("Path");
            }
        }

        public string LocalMapping
        {
            get { return _LocalMapping; }
            set
            {
                // Die Datenbank erwartet einen nicht Null Wert. Das NotNull(default ='') wird von Entity Framework nicht erfüllt.
                if (value == null) value = string.Empty;
                _LocalMapping = value;
                OnPropertyChanged("LocalMapping");
            }
        }


        #endregion
    }

}
