using Finanzmanager.Model;
using System.Collections.Generic;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Interface for RegularBooking table
    /// </summary>
    public interface IRegularBooking : ITableBase
    {
        /// <summary>
        /// Inserts a list of RegularBookings into the table
        /// </summary>
        /// <param name="RegularBookings">List of RegularBookings which should be inserted</param>
        /// <returns>true, if list was inserted successfully</returns>
        bool Insert(List<RegularBooking> RegularBookings);
        /// <summary>
        /// Insert a RegularBooking into the table
        /// </summary>
        /// <param name="RegularBooking">RegularBooking to insert</param>
        /// <returns>true, if Booking was inserted successfully</returns>
        bool Insert(RegularBooking RegularBooking, ref int NewID);
        /// <summary>
        /// Insert a RegularBooking into the table
        /// </summary>
        /// <param name="RegularBooking">RegularBooking to insert</param>
        /// <returns>true, if Booking was inserted successfully</returns>
        bool Insert(RegularBooking RegularBooking);
        /// <summary>
        /// Deletes one or more RegularBooking
        /// </summary>
        /// <param name="Where">Where-Condition which RegularBooking should be deleted</param>
        /// <returns>true, if RegularBooking were deleted successfully</returns>
        bool Delete(string Where);
        /// <summary>
        /// Gets all RegularBookings of a user
        /// </summary>
        /// <param name="User">User to get RegularBookings</param>
        /// <returns>List of RegularBookings</returns>
        List<RegularBooking> GetAll(User User);
        /// <summary>
        /// Gets Content of a single RegularBooking
        /// </summary>
        /// <param name="UserID"></param>
        /// <param name="ID"></param>
        /// <returns>Single RegularBooking</returns>
        RegularBooking GetSingleContent(int UserID, int ID);
        /// <summary>
        /// Updates the given RegularBooking
        /// </summary>
        /// <param name="RegularBooking">RegularBooking to update</param>
        /// <returns>true, if RegularBooking was updated successfully</returns>
        bool Update(RegularBooking RegularBooking);
    }
}
