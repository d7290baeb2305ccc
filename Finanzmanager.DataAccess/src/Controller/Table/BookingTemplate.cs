/*
 * Stores, changes, deletes and reads booking template rows in the table named by
 * DatabaseInfo.TN_BookingTemplates, and every database call goes through TableManager. Inserts
 * turn models into a DataTable through ToDataTable and FillDataRow, keeping a Guid-to-row map
 * alongside it. They then send the table to InsertLine and pass table and map to UpdateModelBaseId
 * before the tag relations are saved. Updates build an UpdateValue from ToUpdateValues or from the
 * caller's columns, with a where clause that selects the rows. Reading runs a user-filtered select
 * and rebuilds models in ToBookingTemplate, which resolves bank accounts, users, categories and
 * tags from lists loaded once per call.
 */
using Finanzmanager.DataAccess;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Microsoft.Practices.Unity;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    /// <summary>
    /// Class for handling controls of booking template table
    /// </summary>
    public class BookingTemplate : ControllerBase, IBookingTemplate
    {
        #region Construction and Init
        /// <summary>
        /// constructor of DbCon
        /// </summary>
        /// <param name="Unity">used to resolve interfeces</param>
        public BookingTemplate(IUnityContainer Unity) : base(Unity) { }
        #endregion

        #region IBookingTemplate
        /// <summary>
        /// Insert given full data into database that are inside data model
        /// </summary>
        /// <param name="BookingTemplates">data model</param>
        /// <returns>true if successful otherwise false</returns>
        public bool Insert(List<Model.BookingTemplate> BookingTemplates)
        {
            // Null and empty lists count as success and touch nothing. A failed InsertLine is
            // raised as an exception, and the catch block rethrows it unchanged, so callers see a
            // failure as an exception rather than as a false result.
            try
            {
                // check parameter
                if (BookingTemplates == null) { return true; } if (BookingTemplates.Count <= 0) { return true; }
                // Item1 holds one row per template in list order, and Item2 maps each template's
                // Guid to its row. Two templates sharing a Guid make Hashtable.Add throw inside
                // ToDataTable.
                var _DataTuple = ToDataTable(BookingTemplates);
                var _DataTable = _DataTuple.Item1;
                if (_DataTable.Rows.Count <= 0) { return true; }
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, _DataTable)) { throw new Exception("Unable to store new templates!"); }
                // UpdateModelBaseId receives the inserted table together with the Guid-to-row map
                // built by ToDataTable. Its returned list replaces the local reference that the
                // tag step below walks through.
                BookingTemplates = UpdateModelBaseId<Model.BookingTemplate>(_DataTable, _DataTuple.Item2, BookingTemplates);
                BookingTemplates.ForEach(lBookingTemplate =>
                {
                    // Tag relations are written only for templates whose ID is above zero at this
                    // point, and templates left at zero are skipped silently. SaveTagRelations
                    // results are not collected, so the method returns true once the insert itself
                    // has succeeded.
                    if (lBookingTemplate.ID > 0) { SaveTagRelations(lBookingTemplate.ID, Model.TagRelation.EAssociatedItemType.BookingTemplate, lBookingTemplate.Tags); }
                });
                return true;
            }
            catch { throw; }
        }

        /// <summary>
        /// Insert given data
        /// </summary>
        /// <param name="BookingTemplate">data to insert</param>
        /// <returns>true if successful otherwise false</returns>
        public bool Insert(Model.BookingTemplate BookingTemplate)
        {
            // Follows the same path as the list insert for a single template, except that the
            // result of SaveTagRelations becomes the return value and no ID check guards the tag
            // step.
            try
            {
                // check parameter
                if (BookingTemplate == null) { return true; }
                // ToDataTable yields a one-row table and a map holding only this template's Guid.
                var _DataTuple = ToDataTable(BookingTemplate);
                var _DataTable = _DataTuple.Item1;
                if (_DataTable.Rows.Count <= 0) { return true; }
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, _DataTable)) { throw new Exception("Unable to store new template!"); }
                // update original model
                List<Model.BookingTemplate> lBookingTemplate = new List<Model.BookingTemplate>() { BookingTemplate };
                // The template is wrapped in a list because UpdateModelBaseId works on lists. The
                // returned list is kept in the local only, and the tag step reads the ID from the
                // template object that was passed in.
                lBookingTemplate = UpdateModelBaseId<Model.BookingTemplate>(_DataTable, _DataTuple.Item2, lBookingTemplate);
                return SaveTagRelations(BookingTemplate.ID, Model.TagRelation.EAssociatedItemType.BookingTemplate, BookingTemplate.Tags);
            }
            catch { throw; }
        }

        /// <summary>
        /// Update given data
        /// </summary>
        /// <param name="BookingTemplate">ata to update</param>
        /// <returns>true if successful otherwise false</returns>
        public bool Update(Model.BookingTemplate BookingTemplate)
        {
            // IsChanged is cleared only when UpdateLine reports success, but tag relations are
            // saved in either case and their result is what the method returns.
            try
            {
                // check parameter
                if (BookingTemplate == null) { return true; }
                Contracts.Publictypes.Database.UpdateValue lUpdateValue = ToUpdateValues(BookingTemplate);
                // The update targets exactly one row by primary key. Every column from
                // ToUpdateValues is overwritten.
                lUpdateValue.Where = String.Format("ID={0}", BookingTemplate.ID);
                if (TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, new List<Contracts.Publictypes.Database.UpdateValue>() { lUpdateValue })) { BookingTemplate.IsChanged = false; }
                return SaveTagRelations(BookingTemplate.ID, Model.TagRelation.EAssociatedItemType.BookingTemplate, BookingTemplate.Tags);
            }
            catch { throw; }
        }

        /// <summary>
        /// Delete templates matching the given where clause
        /// </summary>
        /// <param name="Where">Where clause</param>
        /// <returns>true if successful otherwise false</returns>
        public bool Delete(string Where)
        {
            // The where clause goes to DeleteLine as given, so it alone decides which rows are
            // removed, and DeleteLine's result is returned directly.
            try { return TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, Where); }
            catch { throw; }
        }

        /// <summary>
        /// Get all booking templates
        /// </summary>
        /// <param name="User">user</param>
        /// <returns>List of Bookings or NULL</returns>
        public List<Model.BookingTemplate> GetAll(Model.User User)
        {
            // Returns the templates whose UserID equals the user's ID, sorted by Title. A null
            // DataSet gives an empty list rather than null, and a null User throws when User.ID is
            // read.
            try
            {
                List<Model.BookingTemplate> _Retval = new List<Model.BookingTemplate>();
                string _SQL = String.Format("Select * From {0} Where UserID='{1}' Order By Title", DatabaseInfo.TN_BookingTemplates, User.ID);
                DataSet _DataSet = TableManager.ReadTable(DatabaseInfo.Connection, _SQL);
                if (_DataSet != null)
                {
                    // Only the first table of the DataSet is converted.
                    DataTable _DataTable = _DataSet.Tables[0];
                    _Retval = ToBookingTemplate(_DataTable);
                }
                return _Retval;
            }
            catch { throw; }
        }

        /// <summary>
        /// Update only one given displayed column in all rows by where clause
        /// <para>
        /// Example How to:    
        /// </para>
        /// <para>
        /// public bool Update(Model.Collector Collector)
        /// </para>
        /// <para> 
        /// {   
        /// </para>
        /// <para> 
        /// &#160; // Attribute, Value, Where    
        /// </para>
        /// <para> 
        /// &#160; return UpdateItem(&quot;Text&quot;, 'newvalue', String.Format("ID='{0}'", Collector.ID));    
        /// </para>
        /// <para> 
        /// }    
        /// </para>
        /// </summary>
        /// <param name="ColumnName">name of column</param>
        /// <param name="NewValue">new value</param>
        /// <param name="Where">where clause</param>
        /// <returns>true if successful otherwise false</returns>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            // Returns false without calling the database when the value is null or when the column
            // name or where clause is empty, so this method never sends an update without a
            // filter. Otherwise one column is set on every row the clause matches.
            try
            {
                if (NewValue == null || String.IsNullOrEmpty(ColumnName) || String.IsNullOrEmpty(Where)) { return false; }
                UpdateValue lUpdateValue = new UpdateValue();
                // Only the named column is written, and NewValue is passed on as given.
                lUpdateValue.Content.Add(new UpdateValue.Value() { Column = ColumnName, NewValue = NewValue });
                lUpdateValue.Where = Where;
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, new List<UpdateValue>() { lUpdateValue });
            }
            catch { throw; }
        }

        /// <summary>
        /// Update all given columns by special where clause
        /// <para>
        /// Example How to:    
        /// </para>
        /// <para>
        /// public bool Update(Model.BankAccountStatement Statement)
        /// </para>
        /// <para> 
        /// {   
        /// </para>
        /// <para> 
        /// &#160; Dictionary&lt;string, object&gt; KeyValueCollection = new Dictionary&lt;string, object&gt;();
        /// </para>        
        /// <para> 
        /// &#160; // Attribute, Value, Where    
        /// </para>
        /// <para> 
        /// &#160; KeyValueCollection.Add(&quot;Text&quot;,'newvalue');
        /// </para>        
        /// <para> 
        /// &#160; return UpdateItem(KeyValueCollection, String.Format("ID='{0}'", Collector.ID));    
        /// </para>
        /// <para> 
        /// }    
        /// </para>
        /// </summary>
        /// <param name="KeyValueCollection">key = column name, value = value</param>
        /// <param name="Where">where clause</param>
        /// <returns>true if successful otherwise false</returns>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                // A null or empty dictionary, or an empty where clause, gives false before any
                // database call.
                if (KeyValueCollection == null || KeyValueCollection.Keys.Count() <= 0 || String.IsNullOrEmpty(Where)) { return false; }
                UpdateValue lUpdateValue = new UpdateValue();
                // Each dictionary key becomes one column assignment in a single UpdateValue, so
                // all columns change in one UpdateLine call for the rows matched by Where.
                // Dictionary keys are unique, so no column is set twice.
                foreach (string k in KeyValueCollection.Keys)
                {
                    lUpdateValue.Content.Add(new UpdateValue.Value() { Column = k, NewValue = KeyValueCollection[k] });
                }
                lUpdateValue.Where = Where;
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table() { Name = DatabaseInfo.TN_BookingTemplates }, new List<UpdateValue>() { lUpdateValue });
            }
            catch { throw; }
        }
        #endregion

        #region private functions
        /// <summary>
        /// Convert given model to a data row
        /// </summary>
        /// <param name="Value">model to convert</param>
        /// <returns>data row or NULL</returns>
        private Tuple<DataTable, Hashtable> ToDataTable(Model.BookingTemplate Value)
        {
            try
            {
                DataTable _DataTable = new DataTable();
                Hashtable _HashValues = new Hashtable();
                // The row is added to the table before FillDataRow creates the columns. The new
                // columns therefore land in a table that already contains the row, and the row
                // receives them.
                DataRow _DataRow = _DataTable.NewRow();
                _DataTable.Rows.Add(_DataRow);
                FillDataRow(Value, ref _DataRow);
                // Keyed by the model's Guid so the row can be matched back to its model, and the
                // map is returned as Item2.
                _HashValues.Add(Value.Guid, _DataRow);
                return new Tuple<DataTable, Hashtable>(_DataTable, _HashValues);
            }
            catch (Exception ex) { throw new Exception("Function[ToDataTable]", ex); }
        }

        /// <summary>
        /// Convert given model to a data table
        /// </summary>
        /// <param name="Values">models to convert</param>
        /// <returns>data table or NULL</returns>
        private Tuple<DataTable, Hashtable> ToDataTable(List<Model.BookingTemplate> Values)
        {
            try
            {
                DataTable _DataTable = new DataTable();
                Hashtable _HashValues = new Hashtable();
                // Builds one row per model in list order; columns are created while filling the
                // first row and reused for the rest. A duplicate Guid makes Hashtable.Add throw,
                // and the exception is wrapped with the function name.
                foreach (Model.BookingTemplate lValue in Values)
                {
                    DataRow _DataRow = _DataTable.NewRow();
                    _DataTable.Rows.Add(_DataRow);
                    FillDataRow(lValue, ref _DataRow);
                    _HashValues.Add(lValue.Guid, _DataRow);
                }
                return new Tuple<DataTable, Hashtable>(_DataTable, _HashValues);
            }
            catch (Exception ex) { throw new Exception("Function[ToDataTable]", ex); }
        }

        /// <summary>
        /// Convert given model to a data row
        /// </summary>
        /// <param name="Value">model to convert</param>
        /// <param name="DataRow">data row to fill</param>
        /// <returns>true if successful otherwise false</returns>
        private bool FillDataRow(Model.BookingTemplate Value, ref DataRow DataRow)
        {
            try
            {
                // Columns are created only when missing, so the first call defines the table
                // layout and later calls on the same table only set values. No ID column is added
                // here.
                if (!DataRow.Table.Columns.Contains("Title")) { DataRow.Table.Columns.Add("Title", typeof(string)); }
                if (!DataRow.Table.Columns.Contains("Purpose")) { DataRow.Table.Columns.Add("Purpose", typeof(string)); }
                if (!DataRow.Table.Columns.Contains("Amount")) { DataRow.Table.Columns.Add("Amount", typeof(decimal)); }
                if (!DataRow.Table.Columns.Contains("Notice")) { DataRow.Table.Columns.Add("Notice", typeof(string)); }
                if (!DataRow.Table.Columns.Contains("Kind")) { DataRow.Table.Columns.Add("Kind", typeof(string)); }
                if (!DataRow.Table.Columns.Contains("CategoryName")) { DataRow.Table.Columns.Add("CategoryName", typeof(string)); }
                if (!DataRow.Table.Columns.Contains("CategoryID")) { DataRow.Table.Columns.Add("CategoryID", typeof(int)); }
                if (!DataRow.Table.Columns.Contains("UserID")) { DataRow.Table.Columns.Add("UserID", typeof(int)); }
                if (!DataRow.Table.Columns.Contains("BankAccountID")) { DataRow.Table.Columns.Add("BankAccountID", typeof(int)); }
                if (!DataRow.Table.Columns.Contains("IsOffsetBooking")) { DataRow.Table.Columns.Add("IsOffsetBooking", typeof(bool)); }
                if (!DataRow.Table.Columns.Contains("OffsetBankAccountID")) { DataRow.Table.Columns.Add("OffsetBankAccountID", typeof(int)); }
                // The model's Description is stored in the Title column.
                DataRow["Title"] = Value.Description;
                DataRow["Purpose"] = Value.Purpose;
                DataRow["Amount"] = Value.Amount;
                DataRow["Notice"] = Value.Notice;
                DataRow["Kind"] = Value.Kind;
                // Missing references are written as 0 or as an empty name instead of DBNull. For
                // example, a template without a category stores CategoryID 0 and an empty
                // CategoryName, which ToBookingTemplate turns back into a placeholder category.
                DataRow["CategoryName"] = Value.Category == null ? "" : Value.Category.Name;
                DataRow["CategoryID"] = Value.Category == null ? 0 : Value.Category.ID;
                DataRow["UserID"] = Value.User == null ? 0 : Value.User.ID;
                DataRow["BankAccountID"] = Value.BankAccount == null ? 0 : Value.BankAccount.ID;
                DataRow["IsOffsetBooking"] = Value.IsOffsetBooking;
                DataRow["OffsetBankAccountID"] = Value.OffsetBankAccount == null ? 0 : Value.OffsetBankAccount.ID;
                // Always returns true, and any failure surfaces as an exception wrapped with the
                // function name.
                return true;
            }
            catch (Exception ex) { throw new Exception("Function[FillDataRow]", ex); }
        }

        /// <summary>
        /// Convert given booking template model item to a database update table
        /// </summary>
        /// <param name="BookingTemplate">data to convert</param>
        /// <returns>filled update table or NULL</returns>
        private Contracts.Publictypes.Database.UpdateValue ToUpdateValues(Model.BookingTemplate BookingTemplate)
        {
            try
            {
                // Uses the same column names and the same null-to-0 and null-to-empty rules as
                // FillDataRow, so an update writes the same values an insert would. The Content =
                // { ... } form is a collection initializer that calls Add on the list UpdateValue
                // already holds.
                return new UpdateValue()
                {
                    Content = {
                        new UpdateValue.Value() {Column="Kind", NewValue=BookingTemplate.Kind},
                        new UpdateValue.Value() {Column="Title", NewValue=BookingTemplate.Description},
                        new UpdateValue.Value() {Column="Notice", NewValue=BookingTemplate.Notice},
                        new UpdateValue.Value() {Column="Purpose", NewValue=BookingTemplate.Purpose},
                        new UpdateValue.Value() {Column="Amount", NewValue=BookingTemplate.Amount},
                        new UpdateValue.Value() {Column="IsOffsetBooking", NewValue=BookingTemplate.IsOffsetBooking},
                        new UpdateValue.Value() {Column="CategoryName", NewValue=BookingTemplate.Category == null ? "" : BookingTemplate.Category.Name},
                        new UpdateValue.Value() {Column="CategoryID", NewValue=BookingTemplate.Category == null ? 0 : BookingTemplate.Category.ID},
                        new UpdateValue.Value() {Column="BankAccountID", NewValue=BookingTemplate.BankAccount == null ? 0 : BookingTemplate.BankAccount.ID},
                        new UpdateValue.Value() {Column="OffsetBankAccountID", NewValue=BookingTemplate.OffsetBankAccount == null ? 0 : BookingTemplate.OffsetBankAccount.ID},
                        new UpdateValue.Value() {Column="UserID", NewValue=BookingTemplate.User == null ? 0 : BookingTemplate.User.ID}
                    }};
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Convert given database table to booking template list
        /// </summary>
        /// <param name="Table">data table to convert</param>
        /// <returns>template list or NULL</returns>
        private List<Model.BookingTemplate> ToBookingTemplate(DataTable Table)
        {
            try
            {
                List<Model.BookingTemplate> _BookingTemplates = new List<Model.BookingTemplate>();
                // Bank accounts, users, categories, tags and the tag relations of booking
                // templates are each loaded once per call and then searched in memory for every
                // row, so these reads do not repeat per row.
                List<Model.BankAccount> _BankAccounts = IUnityContainer.Resolve<IBankAccount>().GetAll();
                List<Model.User> _Users = IUnityContainer.Resolve<IUser>().GetAll();
                List<Model.Category> _Categories = IUnityContainer.Resolve<ICategory>().GetAll();
                List<Model.Tag> _TagList = IUnityContainer.Resolve<ITag>().GetAll();
                List<Model.TagRelation> _TagRelation = IUnityContainer.Resolve<ITagRelation>().GetAll(Model.TagRelation.EAssociatedItemType.BookingTemplate);

                foreach (DataRow lRow in Table.Rows)
                {
                    // Scalar columns are read by name through the GetRowValue helpers, and
                    // references are resolved below.
                    Model.BookingTemplate _BookingTemplate = new Model.BookingTemplate()
                    {
                        ID = GetRowValueInt(Table, "ID", lRow),
                        Description = GetRowValueStr(Table, "Title", lRow),
                        Purpose = GetRowValueStr(Table, "Purpose", lRow),
                        Amount = GetRowValueDec(Table, "Amount", lRow),
                        Notice = GetRowValueStr(Table, "Notice", lRow),
                        Kind = GetRowValueStr(Table, "Kind", lRow),
                        IsOffsetBooking = GetRowValueBool(Table, "IsOffsetBooking", lRow),
                    };
                    // List.Find returns null when no entry has the stored ID, so a template whose
                    // bank account is not in the list gets a null BankAccount. The lookup is
                    // skipped entirely when the list is null or empty.
                    int _BankAccountID = GetRowValueInt(Table, "BankAccountID", lRow); if (_BankAccounts != null && _BankAccounts.Count > 0) { _BookingTemplate.BankAccount = _BankAccounts.Find(lBankAccount => lBankAccount.ID == _BankAccountID); }
                    int _OffsetBankAccountID = GetRowValueInt(Table, "OffsetBankAccountID", lRow); if (_BankAccounts != null && _BankAccounts.Count > 0) { _BookingTemplate.OffsetBankAccount = _BankAccounts.Find(lBankAccount => lBankAccount.ID == _OffsetBankAccountID); }
                    int _UserID = GetRowValueInt(Table, "UserID", lRow); if (_Users != null && _Users.Count > 0) { _BookingTemplate.User = _Users.Find(lUser => lUser.ID == _UserID); }
                    int _CategoryID = GetRowValueInt(Table, "CategoryID", lRow); if (_Categories != null && _Categories.Count > 0) { _BookingTemplate.Category = _Categories.Find(lCategory => lCategory.ID == _CategoryID); }
                    // When no category matches, or the match has ID 0, a placeholder category with
                    // ID 0 and ParentID -1 is built from the stored CategoryName. For example, a
                    // row with CategoryID 7 and CategoryName "Rent", where no category 7 exists,
                    // yields Category { ID 0, ParentID -1, Name "Rent" }.
                    if (_BookingTemplate.Category == null || _BookingTemplate.Category.ID.Equals(0)) { String _Name = GetRowValueStr(Table, "CategoryName", lRow); _BookingTemplate.Category = new Model.Category() { ID = 0, ParentID = -1, Name = _Name }; }
                    // For every relation whose AssociatedItemID equals this template's ID, the tag
                    // with the matching TagID is looked up and a new Tag built from it is added.
                    // Relations pointing at tags that are not in the list are skipped.
                    if (_TagRelation != null && _TagList != null) { _TagRelation.FindAll(lTagRelation => { return (lTagRelation.AssociatedItemID == _BookingTemplate.ID); }).ForEach(lTagRelation => { Model.Tag _TagFind = _TagList.Find(lTag => { return (lTag.ID.Equals(lTagRelation.TagID)); }); if (_TagFind != null) { _BookingTemplate.Tags.Add(new Model.Tag(_TagFind)); } }); }
                    // Set after all properties are assigned, so a freshly loaded template starts
                    // unchanged.
                    _BookingTemplate.IsChanged = false;
                    _BookingTemplates.Add(_BookingTemplate);
                }
                return _BookingTemplates;
            }
            catch (Exception ex) { throw new Exception("Function [ToBookingTemplate]", ex); }
        }
        #endregion
    }
}
