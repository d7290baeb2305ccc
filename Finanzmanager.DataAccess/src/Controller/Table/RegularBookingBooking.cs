/*
 * Stores records that pair a BookingID with a RegularBookingID, a TargetDate and a deleted flag in
 * the table named by DatabaseInfo.TN_RegularBookingBookings, and reads, inserts, deletes and
 * updates them through the shared TableManager. Reads run a SELECT and turn each returned DataRow
 * into a model through ToRegularBookingBooking. Inserts go the other way: ToDataTable builds a
 * DataTable, and FillDataRow adds its columns as they are needed before TableManager writes it.
 * Loaded objects always have IsChanged cleared, and inserted ones have it cleared once the write
 * succeeds.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace Finanzmanager.DataAccess.Controller.Table
{
    public class RegularBookingBooking : ControllerBase, Contract.Table.IRegularBookingBooking
    {
        public RegularBookingBooking(Microsoft.Practices.Unity.IUnityContainer Unity) : base(Unity)
        {
        }

        /// <summary>
        /// Builds one row per model, in list order. The table starts with no columns and the first
        /// FillDataRow call adds them, so an empty list gives a table with no rows and no columns,
        /// which Insert treats as nothing to write.
        /// </summary>
        private DataTable ToDataTable(List<Model.RegularBookingBooking> Values)
        {
            try
            {
                DataTable ldtReturn = new DataTable();
                foreach (Model.RegularBookingBooking lRegularBookingBooking in Values)
                {
                    DataRow ldrRow = ldtReturn.NewRow();
                    ldtReturn.Rows.Add(ldrRow);
                    FillDataRow(lRegularBookingBooking, ref ldrRow);
                }

                return ldtReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }

        /// <summary>
        /// Single-object form of the list overload, giving a one-row table with the same four
        /// columns.
        /// </summary>
        private DataTable ToDataTable(Model.RegularBookingBooking Value)
        {
            try
            {
                DataTable ldtReturn = new DataTable();
                DataRow ldrRow = ldtReturn.NewRow();
                ldtReturn.Rows.Add(ldrRow);
                FillDataRow(Value, ref ldrRow);
                return ldtReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }

        /// <summary>
        /// Adds each of the four columns only when the table lacks it, so the first row creates the
        /// schema (int, int, DateTime, bool) and later rows reuse it. It returns true on success;
        /// any failure is rethrown wrapped with the function name.
        /// </summary>
        private bool FillDataRow(Model.RegularBookingBooking Value, ref DataRow DataRow)
        {
            try
            {
                if (!DataRow.Table.Columns.Contains("BookingID"))
                {
                    DataRow.Table.Columns.Add("BookingID", typeof(int));
                }
                if (!DataRow.Table.Columns.Contains("RegularBookingID"))
                {
                    DataRow.Table.Columns.Add("RegularBookingID", typeof(int));
                }
                if (!DataRow.Table.Columns.Contains("TargetDate"))
                {
                    DataRow.Table.Columns.Add("TargetDate", typeof(DateTime));
                }
                if (!DataRow.Table.Columns.Contains("BookingHasBeenDeleted"))
                {
                    DataRow.Table.Columns.Add("BookingHasBeenDeleted", typeof(bool));
                }
                DataRow["BookingID"] = Value.BookingID;
                DataRow["RegularBookingID"] = Value.RegularBookingID;
                DataRow["TargetDate"] = Value.TargetDate;
                DataRow["BookingHasBeenDeleted"] = Value.BookingHasBeenDeleted;

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FillDataRow]", ex);
            }
        }

        /// <summary>
        /// Gives one model per row, in row order; an empty table gives an empty list.
        /// </summary>
        private List<Model.RegularBookingBooking> ToRegularBookingBooking(DataTable Table)
        {
            try
            {
                List<Model.RegularBookingBooking> llstReturn = new List<Model.RegularBookingBooking>();
                foreach (DataRow lDataRow in Table.Rows)
                {
                    Model.RegularBookingBooking lRow = new Model.RegularBookingBooking();
                    lRow.TargetDate = GetRowValueDate(Table, "TargetDate", lDataRow, DateTime.Now);
                    lRow.BookingID = GetRowValueInt(Table, "BookingID", lDataRow, 0);
                    lRow.RegularBookingID = GetRowValueInt(Table, "RegularBookingID", lDataRow, 0);
                    lRow.BookingHasBeenDeleted = GetRowValueBool(Table, "BookingHasBeenDeleted", lDataRow, false);
                    // IsChanged is cleared after all property assignments, so a freshly loaded
                    // object starts out unmodified.
                    lRow.IsChanged = false;
                    llstReturn.Add(lRow);
                }
                return llstReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToRegularBookingBooking]", ex);
            }
        }

        /// <summary>
        /// Returns every stored record. When the query finds no rows, the pre-created empty list is
        /// returned rather than null; the code expects ReadTable to return at least one table.
        /// </summary>
        public List<Model.RegularBookingBooking> GetAll()
        {
            try
            {
                List<Model.RegularBookingBooking> llstReturn = new List<Model.RegularBookingBooking>();
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0}", DatabaseInfo.TN_RegularBookingBookings));
                if (lDataSet.Tables[0].Rows.Count > 0)
                {
                    llstReturn = ToRegularBookingBooking(lDataSet.Tables[0]);
                }
                return llstReturn;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Works like GetAll(), but Where is placed after the WHERE keyword as given, e.g.
        /// "BookingID = 7" gives "Select * From &lt;table&gt; Where BookingID = 7", so it must be
        /// valid condition text.
        /// </summary>
        public List<Model.RegularBookingBooking> GetAll(string Where)
        {
            try
            {
                List<Model.RegularBookingBooking> llstReturn = new List<Model.RegularBookingBooking>();
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where {1}", DatabaseInfo.TN_RegularBookingBookings, Where));
                if (lDataSet.Tables[0].Rows.Count > 0)
                {
                    llstReturn = ToRegularBookingBooking(lDataSet.Tables[0]);
                }
                return llstReturn;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the first record whose column equals Value, or null when none matches. It throws
        /// when ColumnName or Value's text is blank; a null Value fails at Value.ToString() and
        /// comes out wrapped in the same outer exception.
        /// </summary>
        public Model.RegularBookingBooking Find(string ColumnName, object Value)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ColumnName) || string.IsNullOrWhiteSpace(Value.ToString()))
                {
                    throw new Exception("[ColumnName] or [Value] empty!");
                }
                // Closing brackets in the column name are doubled so that the name stays inside
                // the square brackets, e.g. Booking]ID becomes [Booking]]ID].
                string lsSql = string.Format("Select * From {0} WHERE [{1}]=", DatabaseInfo.TN_RegularBookingBookings, ColumnName.Replace("]", "]]"));
                // Values that IsNumeric accepts are appended as they are, e.g. 7 gives "=7".
                // Anything else becomes a quoted literal with its single quotes doubled, so it's
                // gives ='it''s'.
                if (Utilities.Common.IsNumeric(Value))
                {
                    lsSql += Value.ToString();
                }
                else
                {
                    lsSql += "'" + Value.ToString().Replace("'", "''") + "'";
                }
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, lsSql);
                List<Model.RegularBookingBooking> llstRegularBookingBooking = ToRegularBookingBooking(lDataSet.Tables[0]);
                if (llstRegularBookingBooking.Count == 0) return null;
                return llstRegularBookingBooking[0];
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Find(ColumnName, Value)].", ex);
            }
        }

        /// <summary>
        /// Null or empty input returns true without touching the database, as does a table that
        /// ends up with no rows.
        /// </summary>
        public bool Insert(List<Model.RegularBookingBooking> RegularBookingBookings)
        {
            try
            {
                if (RegularBookingBookings == null) return true;
                if (RegularBookingBookings.Count <= 0) return true;
                DataTable ldtRegularBookingBooking = ToDataTable(RegularBookingBookings);
                if (ldtRegularBookingBooking.Rows.Count <= 0) return true;

                bool lblnReturn = TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_RegularBookingBookings }, ldtRegularBookingBooking);

                // Flags are reset only after a successful write; when InsertLine returns false,
                // the objects keep their IsChanged state.
                if (lblnReturn)
                {
                    RegularBookingBookings.ForEach((Model.RegularBookingBooking lRegularBookingBooking) =>
                    {
                        lRegularBookingBooking.IsChanged = false;
                    });
                }
                return lblnReturn;
            }
            catch
            {
                throw;
            }
        }

        public bool Delete(string Where)
        {
            try
            {
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_RegularBookingBookings }, Where);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Returns false without a database call when NewValue is null or ColumnName or Where is
        /// empty. Otherwise it sends one UpdateValue with a single column/value pair, e.g.
        /// ("TargetDate", date, "BookingID = 7") sets TargetDate on the rows with BookingID 7.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                if (NewValue == null || string.IsNullOrEmpty(ColumnName) || string.IsNullOrEmpty(Where)) return false;

                Contracts.Publictypes.Database.UpdateValue lUpdateValue = new Contracts.Publictypes.Database.UpdateValue();
                lUpdateValue.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value { Column = ColumnName, NewValue = NewValue });
                lUpdateValue.Where = Where;
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_RegularBookingBookings }, new List<Contracts.Publictypes.Database.UpdateValue> { lUpdateValue });
            }
            catch
            {
                throw;
            }
        }

        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new NotImplementedException();
        }
    }
}
