/*
 * Contract for booking access with many read overloads. Bookings can be read for everything, for a
 * where clause, for one user, or for a year or month across one or several users. Every read
 * overload takes IncludeDeletedRegular, which defaults to false. Writes are inserts for a month,
 * updates by where clause and deletes by where clause.
 */
using System.Collections.Generic;
using Finanzmanager.Model;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IBooking : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.Booking> GetAll(bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetAll(string Where, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetAll(User User, bool OnlyForBankAccountBalance = false, bool IncludeDeletedRegular = false);

        /// <summary>
        /// The year and month overloads take Year as a string and Month as a byte, plus an optional
        /// SourceValues list that defaults to null.
        /// </summary>
        List<Finanzmanager.Model.Booking> GetYearContent(string Year, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetYearContent(string Year, User User, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetYearContent(string Year, List<User> Users, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetMonthContent(string Year, byte Month, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetMonthContent(string Year, byte Month, User User, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> GetMonthContent(string Year, byte Month, List<User> Users, List<Finanzmanager.Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false);

        /// <summary>
        /// Here both Month and Year are strings and are paired with a user ID.
        /// </summary>
        bool MonthHasBooking(string Month, string Year, int UserId);


        Finanzmanager.Model.Booking Find(string ColumnName, object Value, bool IncludeDeletedRegular = false);
        List<Finanzmanager.Model.Booking> FindAll(string ColumnName, object Value, bool IncludeDeletedRegular = false);

        /// <summary>
        /// The list goes in by ref, so the implementation may change the caller's list.
        /// </summary>
        bool Insert(byte Month, ref List<Finanzmanager.Model.Booking> Bookings);
        bool Insert(byte Month, Finanzmanager.Model.Booking Booking, bool RaiseJournalInfoEvent = true);
        bool Update(Finanzmanager.Model.Booking Booking, string Where);
        bool Delete(string Where);

        /// <summary>
        /// The result maps int keys to lists of ints.
        /// </summary>
        Dictionary<int, List<int>> GetAllMonthsWithBooking();
        List<string> GetAllYears();
        List<int> GetUsedCategoryIDs();

        bool RemoveDocumentRelations(int DocumentID);
    }
}
