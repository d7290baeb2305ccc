/*
 * Contract for account-category access on CategoryBase models: read all, insert, update, delete
 * one or delete all, each write returning a success flag.
 */
using System.Collections.Generic;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IAccountCategory : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.CategoryBase> GetAll();
        bool Update(Finanzmanager.Model.CategoryBase Category);
        bool Delete(Finanzmanager.Model.CategoryBase Category);
        bool Insert(Finanzmanager.Model.CategoryBase Category);
        bool DeleteAll();
    }
}
