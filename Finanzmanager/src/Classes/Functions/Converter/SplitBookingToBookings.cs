/*
 * Expands a split booking into one ordinary booking per split entry; each is copied from the
 * parent and then given that entry's amount, category, notice and purpose.
 */
using Finanzmanager.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Finanzmanager.Classes.Functions.Converter
{
    public class SplitBookingToBookings
    {
        public static List<Booking> ToBookings(Booking BookingWithSplits)
        {
            if (BookingWithSplits == null)
                throw new System.NullReferenceException("BookingWithSplits is not set");

            // A booking without splits yields an empty list, not the booking itself.
            if (!BookingWithSplits.IsSplitBooking)
                return new List<Booking>();

            List<Booking> bookings = new List<Booking>();

            foreach (var item in BookingWithSplits.SplitEntries)
            {
                bookings.Add(new Booking(BookingWithSplits));

                bookings.Last().Amount = item.Amount;
                bookings.Last().Category = item.Category;
                bookings.Last().IsSplitBooking = false;
                bookings.Last().Notice = item.Notice;
                bookings.Last().Purpose = item.Purpose;
                // Clearing the copy's split entries keeps each result a plain, non-split booking.
                bookings.Last().SplitEntries.Clear();
            }

            return bookings;
        }
    }
}
