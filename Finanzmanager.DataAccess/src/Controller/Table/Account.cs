using Finanzmanager.DataAccess.Contract;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Contracts.Publictypes.Database;
using Microsoft.Practices.Unity;
using Finanzmanager.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Finanzmanager.Utilities;

namespace Finanzmanager.DataAccess.Controller.Table
{
    /// <summary>
    /// Provides the database functionality for Account's
    /// </summary>
    public class Account : ControllerBase, IAccount, ITableBase
    {
        /// <summary>
        /// Initialize a new instance of the Account class
        /// </summary>
        /// <param name="Unity">Containers to register and resolve objects as components</param>
        public Account(IUnityContainer Unity) : base(Unity)
        {

        }
        /// <summary>
        /// Update a specific column for all data depending on the where clausel
        /// </summary>
        /// <param name="ColumnName">Name of column which has to be updated</param>
        /// <param name="NewValue">New value, same type as column</param>
        /// <param name="Where">Where clause to update only some rows</param>
        /// <returns>Ruturns true if the table is updated</returns>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Update some columns for all data depending on the where clausel
        /// </summary>
        /// <param name="KeyValueCollection">Collection with the columns which has to be updated</param>
        /// <param name="Where">Where clause to update only some rows</param>
        /// <returns>Ruturns true if the table is updated</returns>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Gets a collection of all Account's
        /// </summary>
        /// <returns>Returns a collection of all Account's</returns>
        public List<Model.Account> GetAll()
        {
            string QUERY = "Select * From " + DatabaseInfo.TN_Accounts;

            var LAccounts = new List<Model.Account>();

            // Categories are loaded once for all rows rather than once per account.
            var LAccountCategories = IUnityContainer.Resolve<DataAccess.Contract.Table.IAccountCategory>().GetAll();
            var LResult = TableManager.ReadTable(DatabaseInfo.Connection, QUERY);
            if (LResult != null && LResult.Tables.Count > 0)
            {
                var LTable = LResult.Tables[0];
                foreach (DataRow LRow in LTable.Rows)
                {
                    var LAccount = new Model.Account
                    {
                        ID = GetRowValueInt(LTable, "ID", LRow, 0),
                        Name = GetRowValueStr(LTable, "Name", LRow, ""),
                        Benutzer = GetRowValueStr(LTable, "AccountName", LRow, ""),
                        EMail = GetRowValueStr(LTable, "EMail", LRow, ""),
                        Icon = GetRowValueInt(LTable, "Icon", LRow, 22),
                        Notiz = GetRowValueStr(LTable, "Notice", LRow, ""),
                        Passwort = GetRowValueStr(LTable, "Password", LRow, ""),                        
                        Webseite = GetRowValueStr(LTable, "Website", LRow, ""),
                    };

                    var LAccountCategoryID = GetRowValueInt(LTable, "CategoryID", LRow, 0);
                    if (LAccountCategories != null && LAccountCategories.Count > 0)
                    {                        
                        // An ID with no matching category leaves Category null. So does an empty
                        // category list.
                        LAccount.Category = LAccountCategories.Find(lCategory => lCategory.ID == LAccountCategoryID);                      
                    }
                    // Reset after the initializer because property setters may have marked the
                    // model as changed.
                    LAccount.IsChanged = false;
                    // Rows with an ID of 0 or below, or with no readable ID, are left out of the
                    // result.
                    if(LAccount.ID > 0)
                    {
                        LAccounts.Add(LAccount);
                    }
                }
            }

            return LAccounts;
        }
        /// <summary>
        /// Inserts an new Account into the database
        /// </summary>
        /// <param name="Account">Account which should be inserted</param>
        /// <returns>Returns true if the Account was created or otherwise false</returns>
        public bool Insert(Model.Account Account)
        {
            try
            {
                if(Account == null)
                {
                    return false;
                }
                // A category is required. Without one, this throws instead of returning false,
                // unlike the null check above.
                if (Account.Category == null || Account.Category.ID <= 0)
                {
                    throw new Exception("No category set!!");
                }
                var ThisDataTable = new DataTable();
                // NewRow is called before the columns are added. The row still gets the columns
                // added afterwards before any value is assigned, because DataTable extends
                // existing detached rows.
                var ThisDataRow = ThisDataTable.NewRow();

                // Create columns
                ThisDataTable.Columns.Add("Name", typeof(string));
                ThisDataTable.Columns.Add("AccountName", typeof(string));
                ThisDataTable.Columns.Add("EMail", typeof(string));
                ThisDataTable.Columns.Add("Icon", typeof(int));
                ThisDataTable.Columns.Add("CategoryID", typeof(int));
                ThisDataTable.Columns.Add("Notice", typeof(string));
                ThisDataTable.Columns.Add("Password", typeof(string));
                ThisDataTable.Columns.Add("Website", typeof(string));

                ThisDataRow["Name"] = Account.Name;
                ThisDataRow["AccountName"] = Account.Benutzer;
                ThisDataRow["EMail"] = Account.EMail;
                ThisDataRow["Icon"] = Account.Icon;
                ThisDataRow["CategoryID"] = Account.Category.ID; 
                ThisDataRow["Notice"] = Account.Notiz;
                ThisDataRow["Password"] = Account.Passwort;
                ThisDataRow["Website"] = Account.Webseite;
                 

                ThisDataTable.Rows.Add(ThisDataRow);

                if (ThisDataTable.Rows.Count > 0)
                {
                    int InsertedId = 0;
                    // InsertedId receives the new row ID through ref and is only copied to the
                    // model on success.
                    if (TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Accounts }, ThisDataTable, ref InsertedId))
                    {
                        Account.ID = InsertedId;
                        Account.IsChanged = false;
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return true;
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Updates an account in the database
        /// </summary>
        /// <param name="Account">Account which should be updated</param>
        /// <returns>Returns true if the account was updated or otherwise false</returns>
        public bool Update(Model.Account Account)
        {
            try
            {
                if (Account == null)
                {
                    // A null account counts as success here, whereas Insert and Delete return
                    // false for null.
                    return true;
                }
                if (Account.Category == null || Account.Category.ID <= 0)
                {
                    throw new Exception("No category set!!");
                }
                var TableContent = new List<Contracts.Publictypes.Database.UpdateValue.Value>();

                // Name
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "Name",
                    NewValue = Account.Name
                });
                // Name of account
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "AccountName",
                    NewValue = Account.Benutzer
                });
                // E-Mail
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "EMail",
                    NewValue = Account.EMail
                });
                // Category id
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "CategoryID",
                    NewValue = Account.Category.ID
                });
                // Notiz
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "Notice",
                    NewValue = Account.Notiz
                });
                // Password
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "Password",
                    NewValue = Account.Passwort
                });
                // Website
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "Website",
                    NewValue = Account.Webseite
                });
                // Icon
                TableContent.Add(new Contracts.Publictypes.Database.UpdateValue.Value()
                {
                    Column = "Icon",
                    NewValue = Account.Icon
                });

                var LUpdateContent = new List<Contracts.Publictypes.Database.UpdateValue>()
                {
                    new Contracts.Publictypes.Database.UpdateValue()
                    {
                        // The ID is used as the whole WHERE clause, so an unsaved account with ID
                        // 0 matches no row.
                        Where = "ID=" + Account.ID.ToString(),
                        Content =  TableContent,
                    }
                };


                if (TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Accounts }, LUpdateContent))
                {
                    Account.IsChanged = false;
                    return true;
                }
                else
                {
                    return false;
                }
                 
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Delete a specific Account 
        /// </summary>
        /// <param name="Account">Account which has been deleted</param>
        /// <returns>Reuturns true if the Account was deleted or oherwise false</returns>
        public bool Delete(Model.Account Account)
        {
            try
            {
                if(Account == null)
                {
                    return false;
                }

                // An account with ID 0, not yet inserted, matches no row.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Accounts }, "ID=" + Account.ID.ToString());
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Deletes all rows from the table which is managed by this controller 
        /// </summary>
        /// <returns>Returns true if the rows were deleted or otherwise false</returns>
        public bool DeleteAll()
        {
            try
            {
                // "ID IS NOT NULL" is used as a condition that selects every row with an ID, so
                // all accounts are deleted.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Accounts }, "ID IS NOT NULL");
            }
            catch
            {
                throw;
            }
        }
    }
}
