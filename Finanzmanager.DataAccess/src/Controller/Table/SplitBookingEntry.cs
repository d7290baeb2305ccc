/*
 * Stores and loads the split entries of a booking in the table named by
 * DatabaseInfo.TN_SplitBookingEntries. Insert takes a Model.Booking and writes each of its
 * SplitEntries under the booking's own ID. On success it replaces the entries with objects rebuilt
 * from the table it wrote. Reads go through ToSplitBookingEntry, which matches each row to the
 * category list fetched from the Unity container. A category's ID and name are stored side by
 * side, so a row whose ID matches no loaded category can still show its name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Microsoft.Practices.Unity;

namespace Finanzmanager.DataAccess.Controller.Table
{
    public class SplitBookingEntry : ControllerBase, Contract.Table.ISplitBookingEntry
    {
        public SplitBookingEntry(IUnityContainer Unity) : base(Unity)
        {
        }

        /// <summary>
        /// Returns one model per stored row. An empty result gives an empty list, because
        /// ToSplitBookingEntry then loops over no rows.
        /// </summary>
        public List<Model.SplitBookingEntry> GetAll()
        {
            try
            {
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0}", DatabaseInfo.TN_SplitBookingEntries));
                return ToSplitBookingEntry(lDataSet.Tables[0]);
            }
            catch
            {
                throw;
            }
        }

        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new NotImplementedException("this function is currently not available!");
        }

        /// <summary>
        /// Returns false without a database call when the dictionary is null or empty or Where is
        /// empty. Otherwise each key becomes one column assignment in a single UpdateValue that
        /// shares Where, e.g. {Amount: 10, Notice: "x"} with "ID = 3" sets both columns on row 3.
        /// </summary>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                if (KeyValueCollection == null || KeyValueCollection.Keys.Count <= 0 || string.IsNullOrEmpty(Where)) return false;

                Contracts.Publictypes.Database.UpdateValue lUpdateValue = new Contracts.Publictypes.Database.UpdateValue();
                foreach (string lKey in KeyValueCollection.Keys)
                {
                    lUpdateValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value { Column = lKey, NewValue = KeyValueCollection[lKey] });
                }
                lUpdateValue.Where = Where;
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_SplitBookingEntries }, new List<Contracts.Publictypes.Database.UpdateValue> { lUpdateValue });
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// A null booking, or one without split entries, counts as success. Every row is written
        /// with Booking.ID as BookingID, whatever BookingID the entries themselves hold.
        /// </summary>
        public bool Insert(ref Model.Booking Booking)
        {
            try
            {
                if (Booking == null || Booking.SplitEntries == null || Booking.SplitEntries.Count <= 0) return true;

                DataTable ldtSplitBookingEntry = ToDataTable(Booking.SplitEntries, Booking.ID);
                if (ldtSplitBookingEntry.Rows.Count <= 0) return true;

                bool lblnReturn = TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_SplitBookingEntries }, ldtSplitBookingEntry);

                if (lblnReturn)
                {
                    // Clearing and refilling keeps the same list instance, so anything else
                    // holding Booking.SplitEntries sees the rebuilt entries. The rebuilt entries
                    // come from the in-memory table, which has no ID column, so their IDs depend
                    // on how GetRowValueInt handles a missing column; rebuilding also reloads the
                    // category list.
                    Booking.SplitEntries.Clear();
                    foreach (Model.SplitBookingEntry ltmpSplitEntry in ToSplitBookingEntry(ldtSplitBookingEntry))
                    {
                        Booking.SplitEntries.Add(ltmpSplitEntry);
                    }
                    Booking.IsChanged = false;
                }
                return lblnReturn;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// A blank Where returns true without deleting anything, so an empty condition never
        /// reaches DeleteLine.
        /// </summary>
        public bool Delete(string Where)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(Where)) return true;
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_SplitBookingEntries }, Where);
            }
            catch
            {
                throw;
            }
        }

        #region Private
        private List<Model.SplitBookingEntry> ToSplitBookingEntry(DataTable Table)
        {
            try
            {
                List<Model.SplitBookingEntry> llstReturn = new List<Model.SplitBookingEntry>();
                // Categories are loaded once per call rather than once per row, and each row looks
                // up its category by ID in that list.
                List<Model.Category> llstCategory = IUnityContainer.Resolve<Contract.Table.ICategory>().GetAll();

                foreach (DataRow lDataRow in Table.Rows)
                {
                    Model.SplitBookingEntry lRow = new Model.SplitBookingEntry();
                    lRow.Amount = GetRowValueDec(Table, "Amount", lDataRow, 0);
                    lRow.ID = GetRowValueInt(Table, "ID", lDataRow, 0);
                    lRow.Purpose = GetRowValueStr(Table, "Purpose", lDataRow, "");
                    lRow.Notice = GetRowValueStr(Table, "Notice", lDataRow, "");
                    lRow.BookingID = GetRowValueInt(Table, "BookingID", lDataRow, 0);
                    int lintCategoryID = GetRowValueInt(Table, "CategoryID", lDataRow, 0);
                    if (llstCategory != null && llstCategory.Count > 0)
                    {
                        lRow.Category = llstCategory.Find((Model.Category lCategory) =>
                        {
                            return lCategory.ID == lintCategoryID;
                        });
                    }

                    // When no category matched, or none were loaded, a placeholder is built with
                    // ID 0, ParentID -1 and the stored CategoryName. For example, a row with
                    // CategoryID 12 and CategoryName "Rent", where no category 12 exists, gets {0,
                    // -1, "Rent"}.
                    if (lRow.Category == null)
                    {
                        string lsName = GetRowValueStr(Table, "CategoryName", lDataRow, "");
                        lRow.Category = new Model.Category { ID = 0, ParentID = -1, Name = lsName };
                    }
                    lRow.IsChanged = false;
                    llstReturn.Add(lRow);
                }
                return llstReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToSplitBookingEntry]", ex);
            }
        }

        /// <summary>
        /// Builds one row per entry, in list order, with columns created by the first FillDataRow
        /// call; an empty list gives a table with no rows.
        /// </summary>
        private DataTable ToDataTable(List<Model.SplitBookingEntry> Values, int BookingID)
        {
            try
            {
                DataTable ldtReturn = new DataTable();
                foreach (Model.SplitBookingEntry lSplitBookingEntry in Values)
                {
                    DataRow ldrRow = ldtReturn.NewRow();
                    ldtReturn.Rows.Add(ldrRow);
                    FillDataRow(lSplitBookingEntry, BookingID, ref ldrRow);
                }

                return ldtReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToMonthDataTable]", ex);
            }
        }

        /// <summary>
        /// Adds any of the six columns the table lacks, then fills them. A null Category is written
        /// as ID 0 with an empty name, and BookingID comes from the parameter, not from the entry.
        /// It returns true or throws.
        /// </summary>
        private bool FillDataRow(Model.SplitBookingEntry Value, int BookingID, ref DataRow DataRow)
        {
            try
            {
                if (!DataRow.Table.Columns.Contains("Purpose"))
                {
                    DataRow.Table.Columns.Add("Purpose", typeof(string));
                }
                if (!DataRow.Table.Columns.Contains("Amount"))
                {
                    DataRow.Table.Columns.Add("Amount", typeof(decimal));
                }
                if (!DataRow.Table.Columns.Contains("CategoryName"))
                {
                    DataRow.Table.Columns.Add("CategoryName", typeof(string));
                }
                if (!DataRow.Table.Columns.Contains("CategoryID"))
                {
                    DataRow.Table.Columns.Add("CategoryID", typeof(int));
                }
                if (!DataRow.Table.Columns.Contains("Notice"))
                {
                    DataRow.Table.Columns.Add("Notice", typeof(string));
                }
                if (!DataRow.Table.Columns.Contains("BookingID"))
                {
                    DataRow.Table.Columns.Add("BookingID", typeof(int));
                }
                DataRow["Purpose"] = Value.Purpose;
                DataRow["Amount"] = Value.Amount;
                DataRow["Notice"] = Value.Notice;
                DataRow["BookingID"] = BookingID;
                DataRow["CategoryID"] = Value.Category == null ? 0 : Value.Category.ID;
                DataRow["CategoryName"] = Value.Category == null ? "" : Value.Category.Name;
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
