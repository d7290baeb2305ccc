/*
 * Records one link between a booking and the regular booking it came from, with the date it was
 * due and a flag for whether that booking was deleted. Each setter reports through
 * OnPropertyChanged, and both copying constructors set _OnInitialize around their assignments so
 * that a fresh copy starts with IsChanged false.
 */
using System;
using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
   public class RegularBookingBooking : ModelBase
   {
      #region "Member"

      private Int32 _BookingID;
      private DateTime _TargetDate;
      private Int32 _RegularBookingID;
      private Boolean _BookingHasBeenDeleted;

      #endregion

      #region "Constructors"

      public RegularBookingBooking()
         : base()
      { }

      /// <summary>
      /// Gets a fresh Guid from base() but copies the ID. The copy therefore equals its source when
      /// the ID is nonzero, and differs from it when both IDs are 0, because the Guids then differ.
      /// </summary>
      public RegularBookingBooking(RegularBookingBooking RegularBookingBooking)
         : base()
      {
         _OnInitialize = true;

         ID = RegularBookingBooking.ID;
         TargetDate = RegularBookingBooking.TargetDate;
         RegularBookingID = RegularBookingBooking.RegularBookingID;
         BookingID = RegularBookingBooking.BookingID;
         BookingHasBeenDeleted = RegularBookingBooking.BookingHasBeenDeleted;

         _OnInitialize = false;
      }
      /// <summary>
      /// The booking's ID goes into BookingID, not into ID. The new link keeps ID 0 and compares by
      /// Guid until an ID is assigned.
      /// </summary>
      public RegularBookingBooking(Booking Booking)
         : base()
      {
         _OnInitialize = true;

         TargetDate = Booking.Date;
         BookingID = Booking.ID;
         RegularBookingID = Booking.RegularBookingID;
         BookingHasBeenDeleted = false;
         _OnInitialize = false;
      }

      #endregion

      #region "Properties"
      public DateTime TargetDate
      {
         get { return _TargetDate; }
         set
         {
            _TargetDate = value;
            OnPropertyChanged("TargetDate");
         }
      }

      public Int32 BookingID
      {
         get { return _BookingID; }
         set
         {
            _BookingID = value;
            OnPropertyChanged("BookingID");
         }
      }

      public Int32 RegularBookingID
      {
         get { return _RegularBookingID; }
         set
         {
            _RegularBookingID = value;
            OnPropertyChanged("RegularBookingID");
         }
      }

      public Boolean BookingHasBeenDeleted
      {
         get { return _BookingHasBeenDeleted; }
         set
         {
            _BookingHasBeenDeleted = value;
            OnPropertyChanged("BookingHasBeenDeleted");
         }
      }
      #endregion
   }
}
