/*
 * Contract for booking-template access: insert one or many templates, update one, delete by where
 * clause, and read one user's templates.
 */
using System.Collections.Generic;
using Finanzmanager.Model;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IBookingTemplate : Finanzmanager.DataAccess.Contract.ITableBase
    {
        bool Insert(List<Finanzmanager.Model.BookingTemplate> BookingTemplates);
        bool Insert(Finanzmanager.Model.BookingTemplate BookingTemplate);
        bool Update(Finanzmanager.Model.BookingTemplate BookingTemplate);
        bool Delete(string Where);

        List<Finanzmanager.Model.BookingTemplate> GetAll(User User);
    }
}
