/*
 * Maps bank accounts between the bank account table and Model.BankAccount objects through
 * TableManager and the shared DatabaseInfo.Connection. Reads go through ToBankAccount, which turns
 * each row into an object and attaches the matching user loaded from IUser. Writes go the other
 * way, through ToDataTable and FillDataRow for inserts and ToUpdateValues for updates, and both
 * store the user as UserID with 0 meaning none. Deleting an account object first cleans up the
 * booking templates, bookings and regular bookings that point at it, then removes the account row.
 * Exceptions are rethrown, or, in the conversion helpers, wrapped with the helper's name.
 */
namespace Finanzmanager.DataAccess.Controller.Table
{
    using System;
    using System.Collections.Generic;
    using System.Data;

    using Finanzmanager.Contracts.Publictypes.Database;
    using Finanzmanager.DataAccess.Contract.Table;
    using Finanzmanager.Model;

    using Microsoft.Practices.Unity;
    using DatabaseInfo = Finanzmanager.DataAccess.DatabaseInfo;

    public class BankAccount : ControllerBase, IBankAccount
    {
        #region Constructor

        public BankAccount(IUnityContainer Unity) : base(Unity)
        {
        }

        #endregion
        #region IBankAccount Members

        #region GetAll

        /// <summary>
        /// Returns all accounts sorted by name without regard to letter case. The query result is
        /// expected to hold at least one table, which Tables[0] reads directly.
        /// </summary>
        public List<Model.BankAccount> GetAll()
        {
            try
            {
                DataTable table = TableManager.ReadTable(DatabaseInfo.Connection, String.Format("Select * From {0} Order By Name COLLATE NOCASE ASC", DatabaseInfo.TN_BankAccounts)).Tables[0];
                return ToBankAccount(table);
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Same as GetAll, but limited to accounts whose UserID equals the given value, which is
        /// written into the filter as a quoted literal.
        /// </summary>
        public List<Model.BankAccount> GetAll(int UserID)
        {
            try
            {
                DataTable table = TableManager.ReadTable(DatabaseInfo.Connection, String.Format("Select * From {0} Where UserID='{1}' Order By Name COLLATE NOCASE ASC", DatabaseInfo.TN_BankAccounts, UserID)).Tables[0];
                return ToBankAccount(table);
            }
            catch
            {
                throw;
            }
        }

        #endregion

        #region GetBankAccount

        /// <summary>
        /// Looks up one account by owner and ID. When nothing matches, it returns a new, empty
        /// Model.BankAccount instead of null, so callers must inspect its content (such as ID)
        /// rather than test for null. When several rows match, the first one wins.
        /// </summary>
        public Model.BankAccount GetBankAccount(int UserID, int ID)
        {
            try
            {
                DataTable table = TableManager.ReadTable(DatabaseInfo.Connection, String.Format("Select * From {0} Where UserID='{1}' And ID={2}", DatabaseInfo.TN_BankAccounts, UserID, ID)).Tables[0];
                var       accounts = ToBankAccount(table);
                if (accounts.Count <= 0)
                {
                   return new Model.BankAccount();
                }
                return accounts[0];
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Insert

        /// <summary>
        /// Inserts one account and passes out the ID the database assigned. A null account counts
        /// as success with CreatedID 0. Otherwise both the result and CreatedID come from
        /// InsertLine.
        /// </summary>
        public bool Insert(Model.BankAccount BankAccount, out int CreatedID)
        {
            try
            {
                if (BankAccount == null)
                {
                    CreatedID = 0;
                    return true;
                }
                // The account is wrapped in a list so the shared ToDataTable conversion can build
                // the single-row table along with its columns.
                DataTable dt = ToDataTable(new List<Model.BankAccount>
                                           {
                                               BankAccount
                                           });
                if (dt.Rows.Count <= 0)
                {
                    CreatedID = 0;
                    return true;
                }
                // Assigned before the call because an out parameter must be definitely assigned
                // before it can be passed by ref.
                CreatedID = 0;
                return TableManager.InsertLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_BankAccounts
                                                                        }, dt, ref CreatedID);
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Update

        /// <summary>
        /// Writes all editable columns of one account to the row with its ID and returns
        /// UpdateLine's result. A null account counts as success, and IsChanged is not reset here.
        /// </summary>
        public bool Update(Model.BankAccount BankAccount)
        {
            try
            {
                if (BankAccount == null)
                {
                    return true;
                }

                UpdateValue oUpdateValue = ToUpdateValues(BankAccount);
                oUpdateValue.Where = String.Format("ID={0}", BankAccount.ID);

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_BankAccounts
                                                                        }, new List<UpdateValue>
                                                                           {
                                                                               oUpdateValue
                                                                           });
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Delete

        /// <summary>
        /// Passes the condition text to DeleteLine unchanged, so the caller's text alone decides
        /// which rows are removed.
        /// </summary>
        public bool Delete(string Where)
        {
            try
            {
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_BankAccounts
                                                                        }, Where);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Removes an account after its dependents, in this order: booking templates, bookings,
        /// regular bookings, then the account row. In each dependent table, rows owned by the
        /// account are deleted, and rows that only name it as offset account get
        /// OffsetBankAccountID set to 0. The using blocks dispose each resolved controller once its
        /// step is done. The method returns the result of the final account delete, and the earlier
        /// results are not checked.
        /// </summary>
        public bool Delete(Model.BankAccount BankAccount)
        {
            try
            {
                using (BookingTemplate oBookingTemplate = IUnityContainer.Resolve<BookingTemplate>())
                {
                    oBookingTemplate.Delete(String.Format("BankAccountID='{0}'", BankAccount.ID));
                    oBookingTemplate.UpdateColumn("OffsetBankAccountID", "0", String.Format("OffsetBankAccountID='{0}'", BankAccount.ID));
                }
                using (Booking oBooking = IUnityContainer.Resolve<Booking>())
                {
                    oBooking.Delete(String.Format("BankAccountID='{0}'", BankAccount.ID));
                    // Bookings that use this account as offset and have a nonzero OffsetBookingID
                    // are deleted outright, and the next line resets the offset only on the ones
                    // that remain.
                    oBooking.Delete(String.Format("OffsetBankAccountID='{0}' And OffsetBookingID<>'0'", BankAccount.ID));
                    oBooking.UpdateColumn("OffsetBankAccountID", "0", String.Format("OffsetBankAccountID='{0}'", BankAccount.ID));
                }
                using (RegularBooking oRegularBooking = IUnityContainer.Resolve<RegularBooking>())
                {
                    oRegularBooking.Delete(String.Format("BankAccountID='{0}'", BankAccount.ID));
                    oRegularBooking.UpdateColumn("OffsetBankAccountID", "0", String.Format("OffsetBankAccountID='{0}'", BankAccount.ID));
                }
                return Delete(String.Format("ID={0}", BankAccount.ID));
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region UpdateColumn

        /// <summary>
        /// Sets a single column on all rows matching Where. It returns false without writing when
        /// the value is null or the column name or condition is empty, so it cannot write NULL or
        /// update the whole table.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                if (NewValue == null || String.IsNullOrEmpty(ColumnName) || String.IsNullOrEmpty(Where))
                {
                    return false;
                }
                UpdateValue updateValue = new UpdateValue();
                updateValue.Content.Add(new UpdateValue.Value
                                        {
                                            Column   = ColumnName,
                                            NewValue = NewValue
                                        });
                updateValue.Where = Where;
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_BankAccounts
                                                                        }, new List<UpdateValue>
                                                                           {
                                                                               updateValue
                                                                           });
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region UpdateColumns

        /// <summary>
        /// Like UpdateColumn, but writes every dictionary entry as one column update under the same
        /// condition. For example, {Name: "Giro", IsActive: true} with "ID=5" updates both columns
        /// of row 5 in a single UpdateLine call. A null or empty dictionary, or an empty condition,
        /// returns false.
        /// </summary>
        public bool UpdateColumns(Dictionary<String, Object> KeyValueCollection, string Where)
        {
            try
            {
                if (KeyValueCollection == null || KeyValueCollection.Keys.Count <= 0 || String.IsNullOrEmpty(Where))
                {
                    return false;
                }
                UpdateValue updateValue = new UpdateValue();
                foreach (String Key in KeyValueCollection.Keys)
                {
                    updateValue.Content.Add(new UpdateValue.Value
                                            {
                                                Column   = Key,
                                                NewValue = KeyValueCollection[Key]
                                            });
                }
                updateValue.Where = Where;

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_BankAccounts
                                                                        }, new List<UpdateValue>
                                                                           {
                                                                               updateValue
                                                                           });
            }
            catch
            {
                throw;
            }
        }

        #endregion

        #endregion
        #region Helper functions

        /// <summary>
        /// Converts each row into a Model.BankAccount, using the given defaults for missing values:
        /// empty strings, false, 0, and the current time for StartDate. It attaches the user whose
        /// ID equals the row's UserID, loading the user list once per call rather than once per
        /// row. User stays null when the list is empty or holds no match, and any failure is
        /// rethrown wrapped with the function name.
        /// </summary>
        private List<Model.BankAccount> ToBankAccount(DataTable Table)
        {
            try
            {
                List<Model.BankAccount> oValues   = new List<Model.BankAccount>();
                var                     listuser  = IUnityContainer.Resolve<IUser>().GetAll();

                if (Table.Rows.Count > 0)
                {
                    foreach (DataRow dr in Table.Rows)
                    {
                        Model.BankAccount oValue = new Model.BankAccount
                                                   {
                                                       ID = GetRowValueInt(Table, "ID", dr, 0),
                                                       Name = GetRowValueStr(Table, "Name", dr, ""),
                                                       IsDefault = GetRowValueBool(Table, "IsDefault", dr, false),
                                                       StartDate = GetRowValueDate(Table, "StartDate", dr, DateTime.Now),
                                                       Notice = GetRowValueStr(Table, "Notice", dr, ""),
                                                       StartBalance = GetRowValueDec(Table, "StartBalance", dr, 0m),
                                                       IsActive = GetRowValueBool(Table, "IsActive", dr, false)
                                                   };
                        int UserID = GetRowValueInt(Table, "UserID", dr, 0);
                        if (listuser != null && listuser.Count > 0)
                        {
                            oValue.User = listuser.Find(lUser   => lUser.ID == UserID);
                        }
                        // Reset last, so the property assignments above leave the object marked
                        // unmodified.
                        oValue.IsChanged = false;
                        oValues.Add(oValue);
                    }
                }
                return oValues;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToBankAccount]", ex);
            }
        }
        /// <summary>
        /// Builds the column/value pairs for an update without a condition, which Update adds as
        /// the ID filter. ID is not among the columns, so it is never changed by an update.
        /// </summary>
        private UpdateValue ToUpdateValues(Model.BankAccount BankAccount)
        {
            try
            {
                return new UpdateValue
                       {
                           Content =
                           {
                               new UpdateValue.Value
                               {
                                   Column   = "IsDefault",
                                   NewValue = BankAccount.IsDefault
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "StartDate",
                                   NewValue = BankAccount.StartDate
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "Name",
                                   NewValue = BankAccount.Name
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "StartBalance",
                                   NewValue = BankAccount.StartBalance
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "UserID",
                                   NewValue = BankAccount.User == null ? 0 : BankAccount.User.ID
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "Notice",
                                   NewValue = BankAccount.Notice
                               },
                               new UpdateValue.Value
                               {
                                   Column   = "IsActive",
                                   NewValue = BankAccount.IsActive
                               }
                           }
                       };
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Builds a table with one row per account. FillDataRow creates the columns while filling
        /// the first row, and later rows reuse them.
        /// </summary>
        private DataTable ToDataTable(List<Model.BankAccount> Values)
        {
            try
            {
                DataTable dt = new DataTable();
                foreach (Model.BankAccount Value in Values)
                {
                    var dr = dt.NewRow();
                    // The row is attached before it is filled, so FillDataRow can add the needed
                    // columns to this same table.
                    dt.Rows.Add(dr);
                    FillDataRow(Value, ref dr);
                }
                return dt;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToDataTable]", ex);
            }
        }
        /// <summary>
        /// Adds any of the seven columns the table lacks, with their types, then copies the
        /// account's values into the row. ID is not written, because Insert gets the new ID back
        /// from InsertLine. The method returns true whenever it finishes, and failures are rethrown
        /// wrapped with the function name.
        /// </summary>
        private bool FillDataRow(Model.BankAccount Value, ref DataRow DataRow)
        {
            try
            {
                if (!DataRow.Table.Columns.Contains("StartBalance"))
                {
                    DataRow.Table.Columns.Add("StartBalance", typeof(decimal));
                }

                if (!DataRow.Table.Columns.Contains("Name"))
                {
                    DataRow.Table.Columns.Add("Name", typeof(string));
                }

                if (!DataRow.Table.Columns.Contains("UserID"))
                {
                    DataRow.Table.Columns.Add("UserID", typeof(int));
                }

                if (!DataRow.Table.Columns.Contains("IsDefault"))
                {
                    DataRow.Table.Columns.Add("IsDefault", typeof(bool));
                }

                if (!DataRow.Table.Columns.Contains("StartDate"))
                {
                    DataRow.Table.Columns.Add("StartDate", typeof(DateTime));
                }

                if (!DataRow.Table.Columns.Contains("Notice"))
                {
                    DataRow.Table.Columns.Add("Notice", typeof(string));
                }
                if (!DataRow.Table.Columns.Contains("IsActive"))
                {
                    DataRow.Table.Columns.Add("IsActive", typeof(bool));
                }

                DataRow["StartBalance"] = Value.StartBalance;
                DataRow["Name"]         = Value.Name;
                // Follows the same convention as ToUpdateValues, storing no user as UserID 0.
                DataRow["UserID"]       = Value.User == null ? 0 : Value.User.ID;
                DataRow["IsDefault"]    = Value.IsDefault;
                DataRow["StartDate"]    = Value.StartDate;
                DataRow["Notice"]       = Value.Notice;
                DataRow["IsActive"]     = Value.IsActive;
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FillDataRow]", ex);
            }
        }

        #endregion
    }
}
