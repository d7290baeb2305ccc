/*
 * Contract for bank-account access: read all accounts or one user's accounts, fetch one by user
 * and ID, insert, update, and delete by model or where clause.
 */
using System.Collections.Generic;
using Finanzmanager.Model;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IBankAccount : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.BankAccount> GetAll();
        List<Finanzmanager.Model.BankAccount> GetAll(int UserID);
        Finanzmanager.Model.BankAccount GetBankAccount(int UserID, int ID);
        /// <summary>
        /// Besides the success flag, Insert hands back the new row's ID through CreatedID.
        /// </summary>
        bool Insert(Finanzmanager.Model.BankAccount BankAccount, out int CreatedID);
        bool Update(Finanzmanager.Model.BankAccount BankAccount);
        bool Delete(string Where);
        bool Delete(Finanzmanager.Model.BankAccount BankAccount);
    }
}
