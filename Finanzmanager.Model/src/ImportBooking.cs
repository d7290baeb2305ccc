/*
 * Extends Booking with import state: whether the booking is imported, selected for import or
 * already imported, web user and web IDs, the import rules applied, and free metadata. Its
 * RefreshObject overload runs the Booking refresh and then copies part of the import state.
 */
using System.Collections.Generic;

namespace Finanzmanager.Model {
    public class ImportBooking : Booking {
        #region Default Values

        private bool _IsImported;
        /// <summary>
        /// New import bookings start selected for import.
        /// </summary>
        private bool _ImportMe = true;
        private bool _IsAlreadyImported;
        private int _WebUserID;
        private int _WebID;
        private List<object> _AppliedImportRule = new List<object>();
        private string _MetaData = string.Empty;

        #endregion //Default Values

        #region Constructors

        public ImportBooking() : base() { }
        public ImportBooking(Dictionary<string, string> TranslatedKinds) : base(TranslatedKinds) { }
        /// <summary>
        /// Beyond the Booking fields, only ImportMe and IsImported are copied. IsAlreadyImported,
        /// the web IDs, the applied rules and the metadata keep their defaults.
        /// </summary>
        public ImportBooking(ImportBooking Booking) : base(Booking) {
            _OnInitialize = true;
            ImportMe = Booking.ImportMe;
            IsImported = Booking.IsImported;
            _OnInitialize = false;
        }
        public ImportBooking(Booking Booking) : base(Booking) { }

        #endregion

        public bool IsImported {
            get { return _IsImported; }
            set {
                _IsImported = value;
                OnPropertyChanged(nameof(IsImported));
            }
        }

        public bool ImportMe {
            get { return _ImportMe; }
            set {
                _ImportMe = value;
                OnPropertyChanged(nameof(ImportMe));
            }
        }

        public bool IsAlreadyImported {
            get { return _IsAlreadyImported; }
            set {
                _IsAlreadyImported = value;
                OnPropertyChanged(nameof(IsAlreadyImported));
            }
        }

        public int WebUserID {
            get { return _WebUserID; }
            set {
                _WebUserID = value;
                OnPropertyChanged(nameof(WebUserID));
            }
        }

        public int WebID {
            get { return _WebID; }
            set {
                _WebID = value;
                OnPropertyChanged(nameof(WebID));
            }
        }

        public List<object> AppliedImportRules {
            get { return _AppliedImportRule; }
            set {
                _AppliedImportRule = value;
                OnPropertyChanged(nameof(AppliedImportRules));
            }
        }

        public string MetaData {
            get { return _MetaData; }
            set {
                // Unlike the string properties of Booking, this setter stores null as given.
                _MetaData = value;
                OnPropertyChanged(nameof(MetaData));
            }
        }

        #region Utility Functions & Methods

        /// <summary>
        /// This is an overload, not an override, so it is chosen only when the argument's static
        /// type is ImportBooking. It copies IsImported, ImportMe, WebUserID and WebID after the
        /// booking fields and leaves the other import fields unchanged.
        /// </summary>
        public void RefreshObject(ImportBooking ImportBooking) {
            base.RefreshObject(ImportBooking);
            IsImported = ImportBooking.IsImported;
            ImportMe = ImportBooking.ImportMe;
            WebUserID = ImportBooking.WebUserID;
            WebID = ImportBooking.WebID;
        }
        #endregion

    }
}
