/*
 * Extends Booking with a Description that falls back to Purpose while none of its own is set. The
 * constructors pass through to Booking, and the template copy also carries over the stored
 * description.
 */
using System.Collections.Generic;

namespace Finanzmanager.Model {
    public class BookingTemplate : Booking {
        #region Default Values

        private string _Description = string.Empty;

        #endregion //Default Values

        #region Constructors

        public BookingTemplate() : base() { }
        public BookingTemplate(Dictionary<string, string> TranslatedKinds) : base(TranslatedKinds) { }
        public BookingTemplate(BookingTemplate BookingTemplate) : base(BookingTemplate) {
            _OnInitialize = true;
            Description = BookingTemplate._Description;
            _OnInitialize = false;
        }
        public BookingTemplate(Booking Booking) : base(Booking) { }

        #endregion //Constructors

        public string Description {
            get {
                // An empty stored description reads as Purpose, so clearing Description makes it
                // follow Purpose again.
                if (!string.IsNullOrEmpty(_Description)) { return _Description; }
                return Purpose;
            }
            set {
                if (value == null) { value = string.Empty; }
                _Description = value;
                OnPropertyChanged(nameof(Description));
            }
        }
    }
}
