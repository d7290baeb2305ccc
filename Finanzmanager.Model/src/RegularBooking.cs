using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Finanzmanager.Model
{
   /// <summary>
   /// A booking that repeats on a schedule: either a fixed interval between StartDate and EndDate,
   /// or an explicit list of dates in IntervallDate, chosen by IsIntervall.
   /// </summary>
   public class RegularBooking : Booking
   {
      #region "Member"

      private bool _IsOpenEnd;
      private bool _ReverseBook;
      private bool _IsIntervall;
      private string _IntervallDate;
      private IntervallTypes _Intervall;
      private DateTime _StartDate;
      private DateTime _EndDate;

      #endregion

      #region "Enumerators"

      public enum IntervallTypes : byte
      {
         Wöchentlich = 1,
         Jede_2_Woche = 2,
         Jede_3_Woche = 3,
         Monatlich = 4,
         Jeden_2_Monat = 5,
         Jeden_3_Monat = 6,
         Jeden_4_Monat = 7,
         Jeden_5_Monat = 8,
         Halbjährlich = 9,
         Jährlich = 10,
         MitteMonat = 11,
         EndeMonat = 12,
      }

#endregion

        #region "Constructors"

        public RegularBooking()
            : base() // Sprung in Constructor der Basisklasse
        {
            // Reverse booking defaults to on for every new instance.
            _ReverseBook = true; // Die Gutschrift wirkt immer umgekehrt !
            _IsIntervall = true;
            _IntervallDate = string.Empty;

            _Intervall = IntervallTypes.Monatlich;
            // Round-tripping through the short date string drops the time of day, leaving today at
            // midnight in the current culture.
            _StartDate = DateTime.Parse(DateTime.Now.ToShortDateString());
            // The default range runs five years from today, also cut to midnight.
            _EndDate = DateTime.Parse((DateTime.Now.AddYears(5)).ToShortDateString());
        }

        public RegularBooking(Dictionary<string, string> TranslatedKinds)
            : base(TranslatedKinds)
        {
            _ReverseBook = true; // Die Gutschrift wirkt immer umgekehrt !
            _IsIntervall = true;
            _IntervallDate = string.Empty;
            _Intervall = IntervallTypes.Monatlich;
            _StartDate = DateTime.Parse(DateTime.Now.ToShortDateString());
            _EndDate = DateTime.Parse((DateTime.Now.AddYears(5)).ToShortDateString());
        }

        /// <summary>
        /// Copies the schedule fields of another regular booking; the defaults above are set first
        /// and then overwritten.
        /// </summary>
        public RegularBooking(RegularBooking Booking)
            : base(Booking)
         {
            _ReverseBook = true; // Die Gutschrift wirkt immer umgekehrt !
            _IsIntervall = true;
            _IntervallDate = string.Empty;
            _Intervall = IntervallTypes.Monatlich;
            _StartDate = DateTime.Parse(DateTime.Now.ToShortDateString());
            _EndDate = DateTime.Parse((DateTime.Now.AddYears(5)).ToShortDateString());

            // While _OnInitialize is set, the property setters below do not record themselves as
            // changed, so the copy starts out unchanged in the schedule fields.
            _OnInitialize = true;

            // EndDate and StartDate are read through their getters, so for a date-list source they
            // receive the computed min and max of its IntervallDate rather than the stored fields.
            EndDate = Booking.EndDate;
            Intervall = Booking.Intervall;
            IntervallDate = Booking._IntervallDate;
            IsIntervall = Booking._IsIntervall;
            ReverseBook = Booking.ReverseBook;
            StartDate = Booking.StartDate;
            IsOpenEnd = Booking.IsOpenEnd;

            _OnInitialize = false;
        }

#endregion

        #region "Properties"

        /// <summary>
        /// Wenn true, dann soll die Gutschrift umgekehrt buchen.
        /// Ist die Gutschrift positiv, so wird sie Wertmäßig negativ auf dem Konto gebucht.
        /// </summary>
        public bool ReverseBook
        {
            get { return _ReverseBook; }
            set
            {
                _ReverseBook = value;
                OnPropertyChanged("ReverseBook");
            }
        }

        /// <summary>
        /// Der Intervall der bestimmt, Wann die Buchung verarbeitet werden kann.
        /// </summary>
        public IntervallTypes Intervall
        {
            get { return _Intervall; }
            set
            {
                _Intervall = value;
                OnPropertyChanged("Intervall");
            }
        }

        /// <summary>
        /// Eine durch "#" getrennte Liste der Datümer, an denen die Buchung durchgeführt wird.
        /// </summary>
        public string IntervallDate
        {
            get { return _IntervallDate; }
            set
            {
                _IntervallDate = value;
                OnPropertyChanged("IntervallDate");
            }
        }

        public bool IsIntervall
        {
            get { return _IsIntervall; }
            set
            {
                _IsIntervall = value;
                OnPropertyChanged("IsIntervall");
            }
        }

        /// <summary>
        /// Wenn der Intervall-Switch auf true eingestellt ist, wird das Datum aus der Property StartDate genommen.
        /// Andernfalls wird das Min Datum aus der Property IntervallDate berechnet. 
        /// </summary>
        public DateTime StartDate
        {
            // With IsIntervall off the stored _StartDate is ignored and the earliest date in
            // IntervallDate is returned instead.
            get { return IsIntervall ? _StartDate.Date : GetMinMaxDate(false); }
            set
            {
                _StartDate = value.Date;
                OnPropertyChanged("StartDate");
            }
        }

        /// <summary>
        /// Wenn der Intervall-Switch auf true eingestellt ist, wird das Datum aus der Property EndDate genommen.
        /// Andernfalls wird das Max Datum aus der Property IntervallDate berechnet.
        /// </summary>
        public DateTime EndDate
        {
            // With IsIntervall off the stored _EndDate is ignored and the latest date in
            // IntervallDate is returned instead.
            get { return IsIntervall ? _EndDate.Date : GetMinMaxDate(true); }
            set
            {
                _EndDate = value.Date;
                OnPropertyChanged("EndDate");
            }
        }

        /// <summary>
        /// Wenn diese Property true ist, wird die Buchung endlos ausgeführt.
        /// </summary>
        public bool IsOpenEnd
        {
            get { return _IsOpenEnd; }
            set
            {
                _IsOpenEnd = value;
                OnPropertyChanged("IsOpenEnd");
            }
        }

        #endregion

        #region "Methodes"

        /// <summary>
        /// Die Methode ermittelt aus der durch "#" getrennten Liste von Datumseinträgen in der Property IntervallDate
        /// das Min. bzw. das Max. Datum.
        /// </summary>
        /// <param name="Max">Wenn true, wird das Max Datum geliefert. Wenn false, so wird das Min Datum geliefert.</param>
        private DateTime GetMinMaxDate(bool Max)
        {
            // An empty list yields the current date and time, not a date at midnight, so the
            // result can carry a time part.
            if (String.IsNullOrEmpty(IntervallDate))
                return DateTime.Now;

            List<DateTime> Dates = new List<DateTime>();
            // Entries that do not parse are skipped silently; "2020-01-05#junk#2020-03-01" gives
            // two dates.
            IntervallDate.Split('#').ToList().ForEach(lDate => { DateTime DateTemp; if (DateTime.TryParse(lDate, out DateTemp)) Dates.Add(DateTemp); });

            // If no entry parses, the current date and time is returned, as for an empty list.
            if (Dates.Count == 0)
                return DateTime.Now;

            if (!Max)
                return Dates.Min();
            else
                return Dates.Max();
        }
        /// <summary>
        /// Refresht ein Objekt auf Grundlage des übergebenen Objektes.
        /// </summary>
        /// <param name="RegularBooking">Das Objekt mit den neuen Werten.</param>
        public void RefreshObject(RegularBooking RegularBooking)
        {
            // The base fields are refreshed before the schedule fields.
            base.RefreshObject((Booking)RegularBooking);
            ReverseBook = RegularBooking.ReverseBook;
            Intervall = RegularBooking.Intervall;
            IntervallDate = RegularBooking.IntervallDate;
            IsIntervall = RegularBooking.IsIntervall;
            // StartDate and EndDate go through the source getters, so a date-list source hands
            // over its computed min and max, which are then stored as plain dates.
            StartDate = RegularBooking.StartDate;
            EndDate = RegularBooking.EndDate;
            IsOpenEnd = RegularBooking.IsOpenEnd;
        }
        #endregion
    }
}
