/*
 * Stores and removes tag-to-item links in the TN_TagRelations table through the base class's
 * TableManager and DatabaseInfo. A link is the three integer columns TagID, AssociatedItemID and
 * AssociatedItemType, with the enum stored as its int value. Reads go through ToTagRelation to
 * turn rows into models. Insert turns one model into a one-row DataTable with ToDataTable and
 * FillDataRow, then passes that table to InsertLine. The delete overloads build where clauses for
 * one item, one tag or one exact link. Most methods wrap failures in an Exception named after the
 * function, but the Booking and RegularBooking deletes rethrow unchanged.
 */
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    /// <summary>
    /// Controller for the tag-relation table. The constructor only hands the Unity container to
    /// ControllerBase, which supplies the table manager and the database info.
    /// </summary>
    public class TagRelation : ControllerBase, Finanzmanager.DataAccess.Contract.Table.ITagRelation
    {
        public TagRelation(IUnityContainer Unity)
            : base(Unity)
        {
        }

        /// <summary>
        /// Builds one table with a row per relation. Columns are created by FillDataRow on the
        /// first row and then reused, so an empty list yields a table with no columns and no rows.
        /// </summary>
        private DataTable ToDataTable(List<Finanzmanager.Model.TagRelation> Values)
        {
            try
            {
                DataTable result = new DataTable();
                foreach (Finanzmanager.Model.TagRelation c in Values)
                {
                    // The row comes from this table, so FillDataRow can reach the table through
                    // DataRow.Table and add any missing columns to it.
                    DataRow row = result.NewRow();
                    result.Rows.Add(row);
                    this.FillDataRow(c, ref row);
                }

                return result;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }
        /// <summary>
        /// Builds a one-row table for a single relation, and this table is what Insert passes to
        /// InsertLine.
        /// </summary>
        private DataTable ToDataTable(Finanzmanager.Model.TagRelation Value)
        {
            try
            {
                DataTable tmpTable = new DataTable();
                DataRow tmpRow = tmpTable.NewRow();
                tmpTable.Rows.Add(tmpRow);

                this.FillDataRow(Value, ref tmpRow);

                return tmpTable;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }
        /// <summary>
        /// Adds each of the three Int32 columns to the row's table only if it is missing, so
        /// filling many rows of one table creates the columns once. It then writes the values,
        /// converting the enum to Int32. For example, TagID 3 on booking 12 becomes the row
        /// TagID=3, AssociatedItemID=12, AssociatedItemType=(int)Booking. It returns true whenever
        /// no exception occurs.
        /// </summary>
        private bool FillDataRow(Finanzmanager.Model.TagRelation Value, ref DataRow DataRow)
        {
            try
            {
                if (!DataRow.Table.Columns.Contains("TagID"))
                    DataRow.Table.Columns.Add("TagID", typeof(System.Int32));

                if (!DataRow.Table.Columns.Contains("AssociatedItemID"))
                    DataRow.Table.Columns.Add("AssociatedItemID", typeof(System.Int32));

                if (!DataRow.Table.Columns.Contains("AssociatedItemType"))
                    DataRow.Table.Columns.Add("AssociatedItemType", typeof(System.Int32));

                DataRow["TagID"] = Value.TagID;
                DataRow["AssociatedItemID"] = Value.AssociatedItemID;
                DataRow["AssociatedItemType"] = Convert.ToInt32(Value.AssociatedItemType);

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FillDataRow]", ex);
            }
        }
        /// <summary>
        /// Builds one model per row, casting the stored integer back to EAssociatedItemType. Each
        /// model is marked unchanged because it matches the database. An empty table gives an empty
        /// list.
        /// </summary>
        private List<Finanzmanager.Model.TagRelation> ToTagRelation(DataTable Table)
        {
            try
            {
                List<Finanzmanager.Model.TagRelation> result = new List<Finanzmanager.Model.TagRelation>();

                foreach (DataRow row in Table.Rows)
                {
                    Finanzmanager.Model.TagRelation value = new Finanzmanager.Model.TagRelation();
                    value.TagID = this.GetRowValueInt(Table, "TagID", row, 0);
                    value.AssociatedItemID = this.GetRowValueInt(Table, "AssociatedItemID", row, 0);
                    value.AssociatedItemType = (Finanzmanager.Model.TagRelation.EAssociatedItemType)this.GetRowValueInt(Table, "AssociatedItemType", row, 0);
                    value.IsChanged = false;

                    result.Add(value);
                }

                return result;

            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToTagRelation]", ex);
            }
        }

        #region ITagRelation
        /// <summary>
        /// Reads every relation row. The result starts as an empty list, so a table with no rows
        /// returns an empty list, never null. The code expects ReadTable to return at least one
        /// table.
        /// </summary>
        public List<Finanzmanager.Model.TagRelation> GetAll()
        {
            try
            {
                List<Finanzmanager.Model.TagRelation> results = new List<Finanzmanager.Model.TagRelation>();

                DataSet tmpData = this.TableManager.ReadTable(this.DatabaseInfo.Connection, string.Format("Select * From {0}", DatabaseInfo.TN_TagRelations));
                if (tmpData.Tables[0].Rows.Count > 0)
                    results = this.ToTagRelation(tmpData.Tables[0]);
                return results;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [GetAll]", ex);
            }
        }
        /// <summary>
        /// A null relation or a TagID of zero or less is rejected. The NotSupportedException is
        /// caught below and comes out wrapped in the generic Exception. AssociatedItemID is not
        /// checked.
        /// </summary>
        public bool Insert(Finanzmanager.Model.TagRelation TagRelation)
        {
            try
            {
                if (TagRelation == null || TagRelation.TagID <= 0)
                    throw (new NotSupportedException("Tag id is less or equals zero!!!"));

                DataTable tmpTable = this.ToDataTable(TagRelation);
                if (tmpTable.Rows.Count > 0)
                {
                    // The Table object carries only the target name, and the column names come
                    // from the DataTable built above. The result is whatever InsertLine reports.
                    Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                    tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                    return this.TableManager.InsertLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpTable);
                }
                else
                    return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Insert (TagRelation As Model.TagRelation)]", ex);
            }
        }
        /// <summary>
        /// Removes every tag link of one booking, whatever the tag. A null booking raises a
        /// NullReferenceException that is rethrown as it is.
        /// </summary>
        public bool Delete(Finanzmanager.Model.Booking Booking)
        {
            try
            {
                if (Booking == null)
                    throw (new NullReferenceException("No 'Booking' object was given!!!"));

                Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                // For booking ID 42 the clause reads "AssociatedItemID=42 AND AssociatedItemType="
                // followed by the int value of EAssociatedItemType.Booking.
                string tmpWhere = string.Format("AssociatedItemID={0} AND AssociatedItemType={1}", Booking.ID, Convert.ToInt32(Finanzmanager.Model.TagRelation.EAssociatedItemType.Booking));

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpWhere);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Same as the Booking overload but matched on the RegularBooking item type, so a booking
        /// and a regular booking that share an ID keep each other's tags.
        /// </summary>
        public bool Delete(Finanzmanager.Model.RegularBooking RegularBooking)
        {
            try
            {
                if (RegularBooking == null)
                    throw (new NullReferenceException("No 'RegularBooking' object was given!!!"));

                Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                string tmpWhere = string.Format("AssociatedItemID={0} AND AssociatedItemType={1}", RegularBooking.ID, Convert.ToInt32(Finanzmanager.Model.TagRelation.EAssociatedItemType.RegularBooking));

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpWhere);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Removes one exact link: all three columns must match, so other tags on the same item
        /// stay.
        /// </summary>
        public bool Delete(Finanzmanager.Model.TagRelation TagRelation)
        {
            try
            {
                if (TagRelation == null)
                    throw (new NullReferenceException("No 'TagRelation' object was given!!!"));

                Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                string tmpWhere = string.Format("TagID={0} AND AssociatedItemID={1} AND AssociatedItemType={2}",
                    TagRelation.TagID, TagRelation.AssociatedItemID, Convert.ToInt32(TagRelation.AssociatedItemType));

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpWhere);
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Delete (TagRelation As Model.TagRelation)]", ex);
            }
        }
        /// <summary>
        /// Removes every link of one tag across all item types, matched on tag.ID.
        /// </summary>
        public bool Delete(Finanzmanager.Model.Tag tag)
        {
            try
            {
                if (tag == null)
                    throw (new NullReferenceException("No 'Tag' object was given!!!"));

                Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                string tmpWhere = string.Format("TagID={0}", tag.ID);

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpWhere);
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Delete (Model.Tag tag)]", ex);
            }
        }


        /// <summary>
        /// Column updates are not supported for this table, so both ITableBase methods throw.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }

        /// <summary>
        /// Like GetAll, but the item type filter is applied in the SQL, using the enum's int value.
        /// </summary>
        public List<Finanzmanager.Model.TagRelation> GetAll(Finanzmanager.Model.TagRelation.EAssociatedItemType AssociatedItemType)
        {
            try
            {
                List<Finanzmanager.Model.TagRelation> results = new List<Finanzmanager.Model.TagRelation>();

                DataSet tmpData = this.TableManager.ReadTable(this.DatabaseInfo.Connection, string.Format("Select * From {0} Where AssociatedItemType = {1}",
                    DatabaseInfo.TN_TagRelations, Convert.ToInt32(AssociatedItemType)));
                if (tmpData.Tables[0].Rows.Count > 0)
                    results = this.ToTagRelation(tmpData.Tables[0]);
                return results;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [GetAll (AssociatedItemType)]", ex);
            }
        }
        /// <summary>
        /// Removes every tag link of one item given by ID and type, without needing a model object.
        /// </summary>
        public bool Delete(int AssociatedItemId, Finanzmanager.Model.TagRelation.EAssociatedItemType AssociatedItemType)
        {
            try
            {
                // Both the ID and the type's int value must be above zero, so an enum member whose
                // value is 0 cannot be used here. For example, (7, Booking) gives
                // "AssociatedItemID=7 AND AssociatedItemType=" followed by Booking's int value.
                if (AssociatedItemId <= 0 || Convert.ToInt32(AssociatedItemType) <= 0)
                    throw (new NullReferenceException("Neither 'AssociatedItemId' nor 'AssociatedItemType' were given!!!"));

                Finanzmanager.Contracts.Publictypes.Database.Table tmpTable_IDW = new Contracts.Publictypes.Database.Table();
                tmpTable_IDW.Name = DatabaseInfo.TN_TagRelations;

                string tmpWhere = string.Format("AssociatedItemID={0} AND AssociatedItemType={1}", AssociatedItemId, Convert.ToInt32(AssociatedItemType));

                return this.TableManager.DeleteLine(this.DatabaseInfo.Connection, tmpTable_IDW, tmpWhere);
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Delete (AssociatedItemId As Int32, AssociatedItemType As Model.TagRelation.EAssociatedItemType)]", ex);
            }
        }
        #endregion
    }
}
