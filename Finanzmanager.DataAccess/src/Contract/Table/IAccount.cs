/*
 * Contract for account-table access: read all accounts, insert, update or delete one account, or
 * delete them all, each reporting success as a bool.
 */
using System.Collections.Generic;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IAccount : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.Account> GetAll();
        bool Insert(Finanzmanager.Model.Account Account);
        bool Update(Finanzmanager.Model.Account Account);
        bool Delete(Finanzmanager.Model.Account Account);


        bool DeleteAll();
    }
}
