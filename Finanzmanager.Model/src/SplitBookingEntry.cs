/*
 * Holds one part of a split booking: an amount, its kind, a category and texts, tied to a parent
 * booking both by reference and by BookingID. Setters record changes through OnPropertyChanged.
 * Validation runs through IDataErrorInfo: the indexer asks the DevExpress helper for each
 * property's message, and GetErrors gathers every non-empty one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using DevExpress.Mvvm;
using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
    public class SplitBookingEntry : ModelBase, IDataErrorInfo
    {
        #region "Member"

        private decimal _Amount;
        private int _BookingID;
        private Category _Category;
        private string _Kind = string.Empty;
        private string _Notice = string.Empty;
        private string _Purpose = string.Empty;
        private Booking _Booking;

        #endregion

        #region "Constructors"

      public SplitBookingEntry()
         : base()
      { }

      /// <summary>
      /// Unlike the other copying constructors, this one does not set _OnInitialize, so every
      /// assignment below is recorded and the copy starts with IsChanged true. The Booking
      /// reference is shared with the source, while the Category is copied into a new object.
      /// </summary>
      public SplitBookingEntry(SplitBookingEntry SplitBookingEntry)
            : base()
        {
            ID = SplitBookingEntry.ID;
            Kind = SplitBookingEntry.Kind;
            Amount = SplitBookingEntry.Amount;
            Notice = SplitBookingEntry.Notice;
            Purpose = SplitBookingEntry.Purpose;
            Booking = SplitBookingEntry.Booking;
            BookingID = SplitBookingEntry.BookingID;
            Category = new Category(SplitBookingEntry.Category);
        }

        #endregion

        #region "Properties"

        public decimal Amount
        {
            get { return _Amount; }
            set
            {
                _Amount = value;
                OnPropertyChanged("Amount");
            }
        }

        /// <summary>
        /// Category carries the Required annotation, which the validation helper behind the indexer
        /// can report as an error when no category is set.
        /// </summary>
        [Required]
        public Category Category
        {
            get { return _Category; }
            set
            {
                _Category = value;
                OnPropertyChanged("Category");
            }
        }

        public Booking Booking
        {
            get { return _Booking; }
            set
            {
                _Booking = value;
                OnPropertyChanged("Booking");
            }
        }

        public string Purpose
        {
            get { return _Purpose; }
            set
            {
                _Purpose = value;
                OnPropertyChanged("Purpose");
            }
        }

        public int BookingID
        {
            get { return _BookingID; }
            set
            {
                _BookingID = value;
                OnPropertyChanged("BookingID");
            }
        }

        /// <summary>
        /// Der Betrag mit dem entsprechenden Vorzeichen - ist die Beschreibung "Expenditure", so wird der Betrag im
        /// Konto von einem vorhandenen Guthaben abgezogen.
        /// </summary>
        public decimal AmountWithSign
        {
            // Only a positive amount of kind Kind_Expenditure is negated: 25 becomes -25, while
            // -25 stays -25 and a revenue of 25 stays 25. Any other Kind, including an empty one,
            // returns Amount unchanged.
            get
            {
                if (!String.IsNullOrEmpty(Kind) && Kind == Kind_Expenditure && Amount > 0)
                    return Amount * -1;
                else
                    return Amount;
            }
        }

        /// <summary>
        /// Handelt es sich bei dem Betrag um eine Einnahme oder Ausgabe?
        /// </summary>
      public string Kind
        {
            get { return _Kind; }
            set
            {
                _Kind = value;
                OnPropertyChanged("Kind");
            }
        }

        public string Notice
        {
            get { return _Notice; }
            set
            {
                // Die Datenbank erwartet einen nicht Null Wert. Das NotNull(default ='') wird von Entity Framework nicht erfüllt.
                if (value == null) value = string.Empty;
                _Notice = value;
                OnPropertyChanged("Notice");
            }
        }

        /// <summary>
        /// Always empty, so no error is reported for the object as a whole; messages come only per
        /// property.
        /// </summary>
        public string Error
        {
            get { return string.Empty; }
        }


        public string this[string columnName]
        {
            get { return IDataErrorInfoHelper.GetErrorText(this, columnName); }
        }
        public List<string> GetErrors
        {
            get
            {
                List<string> ErrorList = new List<string>();
                System.Reflection.PropertyInfo[] mPropertyes = GetType().GetProperties();

                foreach (System.Reflection.PropertyInfo iPropertyType in mPropertyes)
                {
                    // Item is the indexer's reflected name. Skipping it, Error and GetErrors
                    // itself keeps the loop from running the indexer on members that are not data,
                    // and keeps GetErrors from reading itself.
                    if (iPropertyType.Name != "Item" && iPropertyType.Name != "Error" && iPropertyType.Name != "GetErrors")
                        ErrorList.Add(this[iPropertyType.Name]);
                }
                return ErrorList.FindAll(lMessage => !String.IsNullOrEmpty(lMessage));
            }
        }


        #endregion
    }
}
