/*
 * Reads and writes user rows in TN_Users, turning rows into models with ToUser and models into
 * rows with ConvertUserToDataTable. GetUserInformation finds one user by name, else by ID, else by
 * the default flag, and falls back to the first user when no default exists. Delete first removes
 * the user's bank accounts, booking templates, bookings and regular bookings through controllers
 * resolved from the Unity container, then deletes the user row. Insert and Update clear IsChanged
 * only when the write succeeds. Exceptions are rethrown unchanged, except in the two helpers,
 * which wrap them.
 */
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    public class User : ControllerBase, Contract.Table.IUser
    {
        public User(IUnityContainer Unity)
            : base(Unity)
        {
        }

        #region Interface

        /// <summary>
        /// Returns one model per row of the first result table, with an empty list when there are
        /// no users.
        /// </summary>
        public List<Finanzmanager.Model.User> GetAll()
        {
            try
            {
                List<Finanzmanager.Model.User> tmpReturnValues = new List<Finanzmanager.Model.User>();

                DataSet tmpValues = new DataSet();
                tmpValues = this.TableManager.ReadTable(this.DatabaseInfo.Connection, string.Format("Select * From {0}", DatabaseInfo.TN_Users));

                DataTable tmpTable = tmpValues.Tables[0];
                foreach (DataRow tmpRow in tmpTable.Rows)
                {
                    tmpReturnValues.Add(this.ToUser(tmpTable, tmpRow));
                }

                return tmpReturnValues;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// The inserted row has no ID column, so the ID comes from the database. User.ID is not
        /// updated here.
        /// </summary>
        public bool Insert(Finanzmanager.Model.User User)
        {
            try
            {
                //  Create data
                System.Data.DataTable tmpTable = ConvertUserToDataTable(User);

                //  Write data
                bool result = this.TableManager.InsertLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Users }, tmpTable);
                // The flag is cleared only on success, so after a failed write the model still
                // counts as changed.
                if (result)
                    User.IsChanged = false;

                return result;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Name takes precedence over ID, and ID over the default flag. A lookup by name or ID
        /// returns null when nothing matches, because only the default lookup falls back.
        /// </summary>
        public Finanzmanager.Model.User GetUserInformation(string Name = "", int ID = 0)
        {
            try
            {
                //  Prepare query
                string tmpQuery = string.Format("Select * From {0} Where ", DatabaseInfo.TN_Users);

                DataSet tmpValues = new DataSet();
                Finanzmanager.Model.User tmpReturnValue = new Finanzmanager.Model.User();

                //  Prepare return value
                if (!string.IsNullOrEmpty(Name))
                    tmpQuery += @"Name='" + Name.Replace("'", "''") + @"'";
                else if (ID != 0)
                    tmpQuery += @"ID=" + ID.ToString();
                else
                    tmpQuery += @"IsDefault=1";

                //  Retrieve data from table
                DataTable tmpTable = this.TableManager.ReadTable(this.DatabaseInfo.Connection, tmpQuery).Tables[0];

                //  If no matching user exist and Name and ID are not set, the default user cannot be found -> take first user from list
                if (tmpTable.Rows.Count == 0 && string.IsNullOrEmpty(Name) && ID == 0)
                {
                    tmpQuery = string.Format("Select * From {0}", DatabaseInfo.TN_Users);
                    tmpTable = this.TableManager.ReadTable(this.DatabaseInfo.Connection, tmpQuery).Tables[0];
                }

                // An empty result means either no match for the name or ID, or no users at all
                // after the fallback.
                if (tmpTable.Rows.Count == 0)
                    return null;

                // Only the first row is used, so if several users match, for example several with
                // IsDefault=1, the first row returned wins.
                return this.ToUser(tmpTable, tmpTable.Rows[0]);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Writes HideMyData, IsDefault, Name and Password to the row whose ID equals User.ID, in a
        /// single UpdateValue. The ID itself is never written. For ID 3 the clause is "ID = 3".
        /// </summary>
        public bool Update(Finanzmanager.Model.User User)
        {
            try
            {
                List<Contracts.Publictypes.Database.UpdateValue> tmpValues = new List<Contracts.Publictypes.Database.UpdateValue>();
                Contracts.Publictypes.Database.UpdateValue tmpValue = new Contracts.Publictypes.Database.UpdateValue();
                tmpValue.Where = string.Format("ID = {0}", User.ID);
                tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "HideMyData", NewValue = User.HideMyData });
                tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "IsDefault", NewValue = User.isDefault });
                tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "Name", NewValue = User.Name });
                tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "Password", NewValue = User.Password });
                tmpValues.Add(tmpValue);

                bool result = this.TableManager.UpdateLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Users }, tmpValues);
                if (result)
                    User.IsChanged = false;

                return result;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// The user's rows in the other tables are deleted before the user row. Each resolved
        /// controller is disposed by its using block. The results of the dependent deletes are
        /// ignored, and only the user row's result is returned. An exception in any dependent
        /// delete ends the method before the user row is touched.
        /// </summary>
        public bool Delete(Finanzmanager.Model.User User)
        {
            try
            {
                //  Delete bank accounts
                using (Controller.Table.BankAccount DBAccess = IUnityContainer.Resolve<Controller.Table.BankAccount>())
                    DBAccess.Delete(string.Format("UserID='{0}'", User.ID));

                //  Delete booking templates
                using (Controller.Table.BookingTemplate DBAccess = IUnityContainer.Resolve<Controller.Table.BookingTemplate>())
                    DBAccess.Delete(string.Format("UserID='{0}'", User.ID));

                //  Delete bookings
                using (Controller.Table.Booking DBAccess = IUnityContainer.Resolve<Controller.Table.Booking>())
                    DBAccess.Delete(string.Format("UserID='{0}'", User.ID));

                //  Delete regular bookings
                using (Controller.Table.RegularBooking DBAccess = IUnityContainer.Resolve<Controller.Table.RegularBooking>())
                    DBAccess.Delete(string.Format("UserID='{0}'", User.ID));

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Users }, string.Format("ID = {0}", User.ID));
            }
            catch
            {
                throw;
            }
        }


        /// <summary>
        /// Returns false without touching the database when the value is null or the column name or
        /// where clause is empty. This means the method cannot write a database NULL. The where
        /// clause is used as given and may match several users.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                if (NewValue == null || string.IsNullOrEmpty(ColumnName) || string.IsNullOrEmpty(Where))
                    return false;

                Contracts.Publictypes.Database.UpdateValue tmpValue = new Contracts.Publictypes.Database.UpdateValue();
                tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = ColumnName, NewValue = NewValue });
                tmpValue.Where = Where;

                return this.TableManager.UpdateLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Users }, new List<Contracts.Publictypes.Database.UpdateValue>() { tmpValue });
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Every dictionary key becomes one column assignment in the same UpdateValue. A null or
        /// empty dictionary, or an empty where clause, returns false.
        /// </summary>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                if (KeyValueCollection == null || KeyValueCollection.Keys.Count() <= 0 || string.IsNullOrEmpty(Where))
                    return false;

                Contracts.Publictypes.Database.UpdateValue tmpValue = new Contracts.Publictypes.Database.UpdateValue();
                foreach (string tmpKey in KeyValueCollection.Keys)
                {
                    tmpValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = tmpKey, NewValue = KeyValueCollection[tmpKey] });
                }
                tmpValue.Where = Where;

                return this.TableManager.UpdateLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_Users }, new List<Contracts.Publictypes.Database.UpdateValue>() { tmpValue });
            }
            catch
            {
                throw;
            }
        }
        #endregion

        #region Helper
        /// <summary>
        /// Builds a one-row table with the four writable columns. ID is left out so the database
        /// supplies it on insert.
        /// </summary>
        private DataTable ConvertUserToDataTable(Finanzmanager.Model.User User)
        {
            try
            {
                DataTable tmpTable = new DataTable()
                {
                    Columns =
                    {
                        { "Name", typeof(System.String) },
                        { "Password", typeof(System.String) },
                        { "IsDefault", typeof(bool) },
                        { "HideMyData", typeof(bool) }
                    }
                };

                DataRow tmpRow = tmpTable.NewRow();
                tmpRow["Name"] = User.Name;
                tmpRow["Password"] = User.Password;
                tmpRow["IsDefault"] = User.isDefault;
                tmpRow["HideMyData"] = User.HideMyData;
                tmpTable.Rows.Add(tmpRow);

                return tmpTable;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ConvertUserToDataTable] Class [MultiUser]", ex);
            }
        }
        /// <summary>
        /// Maps one row to a model through the base class's typed row readers. The model is marked
        /// unchanged because it matches the database.
        /// </summary>
        private Finanzmanager.Model.User ToUser(DataTable Table, DataRow Row)
        {
            try
            {
                Finanzmanager.Model.User result = new Finanzmanager.Model.User();
                result.ID = this.GetRowValueInt(Table, "ID", Row, 0);
                result.Name = this.GetRowValueStr(Table, "Name", Row, "");
                result.Password = this.GetRowValueStr(Table, "Password", Row, "");
                result.isDefault = this.GetRowValueBool(Table, "IsDefault", Row, false);
                result.HideMyData = this.GetRowValueBool(Table, "HideMyData", Row, false);
                result.IsChanged = false;

                return result;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToUser]", ex);
            }
        }
        #endregion
    }
}
