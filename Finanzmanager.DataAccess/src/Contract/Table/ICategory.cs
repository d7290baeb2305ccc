/*
 * Contract for category access: read all categories or one by ID, insert, update by where clause
 * and delete by where clause.
 */
using System.Collections.Generic;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface ICategory : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.Category> GetAll();
        bool Update(Finanzmanager.Model.Category Category, string Where);
        bool Delete(string Where);
        bool Insert(Finanzmanager.Model.Category Category);
        Finanzmanager.Model.Category GetCategory(int ID);
    }
}
