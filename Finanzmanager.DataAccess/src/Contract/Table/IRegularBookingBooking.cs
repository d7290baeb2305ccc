using Finanzmanager.Model;
using System.Collections.Generic;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the link table that ties recurring bookings to the actual bookings created from
    /// them.
    /// </summary>
    public interface IRegularBookingBooking : ITableBase
    {
        /// <summary>
        /// Gets all RegularBookingBooking-Assignments for a specific user
        /// </summary>
        /// <returns>all RegularBookingBooking-Assignments of a user which are in the specified range</returns>
        List<RegularBookingBooking> GetAll();
        /// <summary>
        /// Gets all RegularBookingBooking-Assignments for a specific Regular Booking
        /// </summary>
        /// <returns>all RegularBookingBooking-Assignments of a user which are in the specified range</returns>
        List<RegularBookingBooking> GetAll(string Where);
        /// <summary>
        /// Find one RegularBookingBooking who has the given value
        /// </summary>
        /// <param name="ColumnName">Columnname where the value should be found</param>
        /// <param name="Value">Value which should be looken for</param>
        /// <returns>RegularBookingBooking which contain the given object</returns>
        RegularBookingBooking Find(string ColumnName, object Value);
        /// <summary>
        /// Inserts a list of RegularBookingBookings into the table
        /// </summary>
        /// <param name="RegularBookingBookings">List of RegularBookingBookings which should be inserted</param>
        /// <returns>true, if list was inserted successfully</returns>
        bool Insert(List<RegularBookingBooking> RegularBookingBookings);
        /// <summary>
        /// Deletes one or more RegularBookingBookings
        /// </summary>
        /// <param name="Where">Where-Condition which RegularBookingBookings should be deleted</param>
        /// <returns>true, if RegularBookingBookings were deleted successfully</returns>
        bool Delete(string Where);
    }
}
