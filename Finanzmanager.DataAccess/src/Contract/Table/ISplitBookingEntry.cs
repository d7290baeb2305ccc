using System.Collections.Generic;
using Finanzmanager.Model;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the split booking entry table, whose entries hang off a Booking.
    /// </summary>
    public interface ISplitBookingEntry : ITableBase
    {
        /// <summary>
        /// Returns every split entry with no filter; narrowing to one booking is left to the
        /// caller.
        /// </summary>
        List<SplitBookingEntry> GetAll();
        /// <summary>
        /// Deletes one or more SplitBooking
        /// </summary>
        /// <param name="Where">Where-Condition which SplitBooking should be deleted</param>
        /// <returns>true, if SplitBooking were deleted successfully</returns>
        bool Delete(string Where);
        /// <summary>
        /// Inserts a list of SlitBookingEntrys into the table and updates the given Booking with the sum
        /// </summary>
        /// <param name="Booking">Booking which should be updated</param>
        /// <returns>true, if list was inserted and Booking was updated successfully</returns>
        bool Insert(ref Booking Booking);
    }
}
