/*
 * Creates, reads, updates and deletes virtual-folder rows (ID, Name, Path) in TN_VirtualFolder
 * through the base class's TableManager. Insert writes Name and Path, receives the generated ID
 * through InsertLine's ref argument, and stores that ID on the model. Update and Delete select the
 * row by the model's ID, and Get and GetAll turn rows into models. A null model makes Delete
 * return false and makes Insert and Update return true, all without a database call. A failed
 * write throws instead of returning false.
 */
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    public class VirtualFolder : ControllerBase, Contract.Table.IVirtualFolder
    {
        public VirtualFolder(IUnityContainer Unity)
            : base(Unity)
        {
        }

        #region Interface

        #region IVirtualFolder
        /// <summary>
        /// When DeleteLine reports failure this method throws, so a return of true means the delete
        /// was reported successful.
        /// </summary>
        public bool Delete(Finanzmanager.Model.VirtualFolder VirtualFolder)
        {
            try
            {
                if (VirtualFolder == null)
                    return false;

                if (!this.TableManager.DeleteLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_VirtualFolder }, string.Format("ID = {0}", VirtualFolder.ID)))
                    throw new Exception("Unable to delete virtual folder!");

                return true;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Returns the first matching row as a model, or null when there is no result table or no
        /// row. The integer ID is appended directly, so Get(4) queries "... Where ID = 4".
        /// </summary>
        public Finanzmanager.Model.VirtualFolder Get(int Id)
        {
            try
            {
                DataSet tmpData = this.TableManager.ReadTable(this.DatabaseInfo.Connection, "Select * From " + DatabaseInfo.TN_VirtualFolder + " Where ID = " + Id.ToString());
                if (tmpData != null && tmpData.Tables.Count > 0)
                {
                    DataTable tmpTable = tmpData.Tables[0];
                    foreach (DataRow tmpRow in tmpTable.Rows)
                    {
                        Finanzmanager.Model.VirtualFolder tmpModel = new Finanzmanager.Model.VirtualFolder();
                        tmpModel.ID = this.GetRowValueInt(tmpTable, "ID", tmpRow, 0);
                        tmpModel.Name = this.GetRowValueStr(tmpTable, "Name", tmpRow, "");
                        tmpModel.Path = this.GetRowValueStr(tmpTable, "Path", tmpRow, "");
                        tmpModel.IsChanged = false;

                        return tmpModel;
                    }
                }

                return null;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Rows whose ID reads as 0 or less are skipped, so only folders with a positive ID are
        /// returned.
        /// </summary>
        public List<Finanzmanager.Model.VirtualFolder> GetAll()
        {
            try
            {
                List<Finanzmanager.Model.VirtualFolder> tmpModels = new List<Finanzmanager.Model.VirtualFolder>();
                DataSet tmpData = this.TableManager.ReadTable(this.DatabaseInfo.Connection, "Select * From " + DatabaseInfo.TN_VirtualFolder);
                if (tmpData != null && tmpData.Tables.Count > 0)
                {
                    DataTable tmpTable = tmpData.Tables[0];
                    foreach (DataRow tmpRow in tmpTable.Rows)
                    {
                        Finanzmanager.Model.VirtualFolder tmpModel = new Finanzmanager.Model.VirtualFolder();
                        tmpModel.ID = this.GetRowValueInt(tmpTable, "ID", tmpRow, 0);
                        tmpModel.Name = this.GetRowValueStr(tmpTable, "Name", tmpRow, "");
                        tmpModel.Path = this.GetRowValueStr(tmpTable, "Path", tmpRow, "");
                        tmpModel.IsChanged = false;

                        if (tmpModel.ID > 0)
                            tmpModels.Add(tmpModel);
                    }
                }

                return tmpModels;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// A null folder counts as nothing to do and returns true.
        /// </summary>
        public bool Insert(Finanzmanager.Model.VirtualFolder VirtualFolder)
        {
            try
            {
                if (VirtualFolder == null)
                    return true;

                DataTable tmpTable = new DataTable();
                DataRow tmpRow = tmpTable.NewRow();
                tmpTable.Rows.Add(tmpRow);
                // The columns are added after the row was added to the table, and the existing row
                // still takes the values set just below.
                tmpTable.Columns.Add("Name", typeof(System.String));
                tmpTable.Columns.Add("Path", typeof(System.String));

                tmpRow["Name"] = VirtualFolder.Name;
                tmpRow["Path"] = VirtualFolder.Path;

                if (tmpTable.Rows.Count <= 0)
                    return true;

                // InsertLine fills CreatedID with the new row's ID, which is then copied to the
                // model. For example, if the database assigns ID 9, VirtualFolder.ID becomes 9 and
                // IsChanged becomes false.
                int CreatedID = 0;
                if (!this.TableManager.InsertLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_VirtualFolder }, tmpTable, ref CreatedID))
                    throw new Exception("Unable to create new virtual folder in table!");

                VirtualFolder.ID = CreatedID;
                VirtualFolder.IsChanged = false;

                return true;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Writes Name and Path to the row whose ID equals VirtualFolder.ID. A null folder returns
        /// true without a database call.
        /// </summary>
        public bool Update(Finanzmanager.Model.VirtualFolder VirtualFolder)
        {
            try
            {
                if (VirtualFolder == null)
                    return true;

                List<Contracts.Publictypes.Database.UpdateValue.Value> tmpValues = new List<Contracts.Publictypes.Database.UpdateValue.Value>();
                tmpValues.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "Name", NewValue = VirtualFolder.Name });
                tmpValues.Add(new Contracts.Publictypes.Database.UpdateValue.Value() { Column = "Path", NewValue = VirtualFolder.Path });

                List<Contracts.Publictypes.Database.UpdateValue> tmpReturnValue = new List<Contracts.Publictypes.Database.UpdateValue>()
                {
                    new Contracts.Publictypes.Database.UpdateValue()
                    {
                        Where = string.Format("ID = {0}", VirtualFolder.ID),
                        Content = tmpValues
                    }
                };

                if (!this.TableManager.UpdateLine(this.DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_VirtualFolder }, tmpReturnValue))
                    throw new Exception("Unable to update document in table!");

                VirtualFolder.IsChanged = false;
                return true;
            }
            catch
            {
                throw;
            }
        }
        #endregion

        #region ITableBase
        /// <summary>
        /// Column updates are not supported for this table, so both ITableBase methods throw
        /// NotSupportedException.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }
        #endregion
        #endregion
    }
}
