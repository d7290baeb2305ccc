using System.Collections.Generic;
using Finanzmanager.Model;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the user table.
    /// </summary>
    public interface IUser : ITableBase
    {
        /// <summary>
        /// Returns every stored user as a list.
        /// </summary>
        List<User> GetAll();
        /// <summary>
        /// Inserts a User into the database
        /// </summary>
        /// <param name="User">User to insert</param>
        /// <returns>true if user could be inserted successfully</returns>
        bool Insert(User User);
        /// <summary>
        /// Both parameters are optional and default to an empty name and an id of zero, so a caller
        /// may pass either the name or the id.
        /// </summary>
        User GetUserInformation(string Name = "", int ID = 0);
        /// <summary>
        /// Updates the given User
        /// </summary>
        /// <param name="User">User with updated values</param>
        /// <returns>true, if User was updated successfully</returns>
        bool Update(User User);
        /// <summary>
        /// Deletes the given User from the database
        /// </summary>
        /// <param name="User">User to delete</param>
        /// <returns>true, if User was deleted successfully</returns>
        bool Delete(User User);
    }
}
