/*
 * Maps rows of the booking-category table to Model.Category objects and writes them back through
 * TableManager on DatabaseInfo.Connection. Reads go through ToCategory, which fills ID, Name and
 * ParentID from a DataRow. GetAll then links parents by searching the loaded list, while
 * GetCategory fetches the parent with a second query. Writes build UpdateValue groups or a one-row
 * DataTable, and the caller supplies the WHERE text for Update, Delete and the column updates.
 * Reads, Insert and a successful Update leave the model with IsChanged cleared.
 */
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.DataAccess.Contract;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Model;
using Microsoft.Practices.Unity;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    using Table = Finanzmanager.Contracts.Publictypes.Database.Table;
    /// <summary>
    /// konkretes Untermodul für den Zugriff auf die Datenquelle
    /// </summary>
    public class Category : ControllerBase, ICategory, ITableBase
    {
        #region Constructor

        public Category(IUnityContainer Unity)
            : base(Unity)
        {
        }

        #endregion End of Constructor

        /// <summary>
        /// Liest alle Kategorien aus der Tabelle
        /// </summary>
        public List<Finanzmanager.Model.Category> GetAll()
        {
            try
            {
                // All rows are read in one query so parents can be resolved in memory afterwards,
                // without one query per category.
                string lSql = string.Format("Select * From {0}", DatabaseInfo.TN_BookingCategories);

                List<Model.Category> Categories = new List<Model.Category>();
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, lSql);

                // When ReadTable returns null, the method returns an empty list rather than null.
                if(lDataSet != null)
                {
                    foreach(DataRow lRow in lDataSet.Tables[0].Rows)
                    {
                        Categories.Add(ToCategory(lDataSet.Tables[0], lRow));
                    }

                    // Linking is a second pass because a parent row may come after its child. For
                    // example, child ID 5 with ParentID 2 is still linked when row 2 is read
                    // later. ParentID 0, or the -1 fallback from ToCategory, leaves Parent null.
                    // Find also yields null when no loaded category has that ID.
                    Categories.ForEach(lCategory =>
                    {
                        if(lCategory.ParentID > 0)
                        {
                            lCategory.Parent =
                            Categories.Find(llCategory => llCategory.ID == lCategory.ParentID);
                        }

                        // IsChanged is reset after Parent is assigned, so each returned category
                        // starts unchanged whatever the assignment did.
                        lCategory.IsChanged = false;
                    });
                }

                return Categories;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Liest eine einzelne Kategorie aus der Tabelle
        /// </summary>
        public Model.Category GetCategory(int ID)
        {
            try
            {
                Model.Category Category = null;
                // ID is an int, so it is formatted into the SQL text as a plain number.
                string lSql = string.Format("Select * From {0} Where ID = {1}", DatabaseInfo.TN_BookingCategories, ID);
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, lSql);

                if(lDataSet != null)
                {
                    DataTable lTable = lDataSet.Tables[0];

                    // No matching row gives null. A null DataSet also ends in null, because
                    // Category is still null at the return.
                    if(lTable.Rows.Count <= 0)
                        return null;

                    DataRow lRow = lTable.Rows[0];

                    Category = new Model.Category();
                    Category = ToCategory(lTable, lRow);

                    // Laden der Elternlevel
                    if(Category.ParentID > 0)
                    {
                        // Only one level is loaded. For category 7 with ParentID 3, row 3 is
                        // fetched, but that parent's own Parent stays unset even if its ParentID
                        // is above 0.
                        lSql = string.Format("Select * From {0} Where ID = {1}", DatabaseInfo.TN_BookingCategories, lRow["ParentID"]);

                        DataSet lParentDataSet = TableManager.ReadTable(DatabaseInfo.Connection, lSql);

                        // If the parent row is missing, Parent stays null while ParentID keeps the
                        // stored value.
                        if(lParentDataSet != null && lParentDataSet.Tables.Count > 0 && lParentDataSet.Tables[0].Rows.Count > 0)
                        {
                            DataRow lParentRow = lParentDataSet.Tables[0].Rows[0];
                            Model.Category lCategory = ToCategory(lParentDataSet.Tables[0], lParentRow);
                            Category.Parent = lCategory;
                        }
                    }

                    Category.IsChanged = false;
                }

                return Category;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Aktualisiert eine Kategorie in der Tabelle
        /// </summary>
        public bool Update(Model.Category Category, string Where)
        {
            try
            {
                List<UpdateValue> lUpdateValueLine = new List<UpdateValue>();
                // The ID column is not part of the values, so Where alone selects the row, e.g.
                // "ID = 4". ParentID is taken from the Parent object, not the ParentID property. A
                // category whose Parent is null is written with ParentID 0 even if it was loaded
                // with ParentID 3.
                UpdateValue lUpdateValues = CategoryToUpdateValues(Category);
                lUpdateValues.Where = Where;
                lUpdateValueLine.Add(lUpdateValues);

                bool l = TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_BookingCategories }, lUpdateValueLine);

                // IsChanged is cleared only when UpdateLine reports success; on false the model
                // stays flagged.
                if(l)
                {
                    Category.IsChanged = false;
                }

                return l;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Löscht eine Kategorie
        /// </summary>
        public bool Delete(string Where)
        {
            try
            {
                // The caller's condition is passed unchanged, so it alone decides which rows are
                // removed.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_BookingCategories }, Where);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Fügt eine neue Kategorie in die Tabelle ein
        /// </summary>
        public bool Insert(Model.Category Category)
        {
            try
            {
                // One-row table with only Name and ParentID. ID is omitted so the database assigns
                // it, and the new value comes back through lNewID.
                DataTable lLogin = new DataTable();
                lLogin.Columns.Add(new DataColumn() { ColumnName = "Name" });
                lLogin.Columns.Add(new DataColumn() { ColumnName = "ParentID" });

                DataRow lRow = lLogin.NewRow();
                lRow["Name"] = Category.Name;
                // ParentID 0 marks a top-level category, matching the ParentID > 0 checks in the
                // read methods.
                lRow["ParentID"] = Category.Parent == null ? 0 : Category.Parent.ID;

                lLogin.Rows.Add(lRow);

                int lNewID = 0;

                // On failure the method returns false and leaves the model's ID and IsChanged
                // untouched.
                if(!TableManager.InsertLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_BookingCategories },
                    lLogin, ref lNewID))
                {
                    return false;
                }

                Category.ID = lNewID;
                Category.IsChanged = false;

                return true;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Aktualisiert einen einzelnen Wert einer Kategorie in der Tabelle
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                // A null value, an empty column name or an empty Where returns false without a
                // database call. A column therefore cannot be set to null through this method.
                if(NewValue == null || string.IsNullOrEmpty(ColumnName) || string.IsNullOrEmpty(Where))
                    return false;

                UpdateValue lUpdateValue = new UpdateValue();
                lUpdateValue.Content.Add(new UpdateValue.Value() { Column = ColumnName, NewValue = NewValue });
                lUpdateValue.Where = Where;

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_BookingCategories }, new List<UpdateValue>() { lUpdateValue });
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// aktualisiert mehrere Werte in der Tabelle Kategorie
        /// </summary>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                // An empty dictionary counts as nothing to write and returns false.
                if(KeyValueCollection == null || KeyValueCollection.Keys.Count() <= 0 || string.IsNullOrEmpty(Where))
                    return false;

                UpdateValue lUpdateValue = new UpdateValue();

                // All pairs go into one UpdateValue, so they are written with a single UpdateLine
                // call under the same Where.
                foreach(string Key in KeyValueCollection.Keys)
                {
                    lUpdateValue.Content.Add(new UpdateValue.Value() { Column = Key, NewValue = KeyValueCollection[Key] });
                }

                lUpdateValue.Where = Where;

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_BookingCategories }, new List<UpdateValue>() { lUpdateValue });
            }
            catch
            {
                throw;
            }
        }

        #region Private Methods

        /// <summary>
        /// Gibt eine Kategorie als UpdateValue-Gruppe zurück
        /// </summary>
        private UpdateValue CategoryToUpdateValues(Model.Category Category, bool SetIDToValues = false)
        {
            try
            {
                // SetIDToValues defaults to false, and Update relies on that default, so the key
                // column is not rewritten.
                UpdateValue lValues = new UpdateValue();

                if(SetIDToValues)
                    lValues.Content.Add(new UpdateValue.Value() { Column = "ID", NewValue = Category.ID });

                lValues.Content.Add(new UpdateValue.Value() { Column = "Name", NewValue = Category.Name });
                // The parent is stored by ID, with 0 when Parent is null, in the same way Insert
                // does.
                lValues.Content.Add(new UpdateValue.Value() { Column = "ParentID", NewValue = Category.Parent == null ? 0 : Category.Parent.ID });


                return lValues;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// konvertiert eine DataRow zu einem CategoryModel
        /// </summary>
        private Model.Category ToCategory(DataTable Table, DataRow Row)
        {
            try
            {
                Model.Category lCategory = new Model.Category();
                // ID and Name are read with the helpers' default fallbacks, while ParentID gets
                // -1. Callers treat any ParentID not above 0 as having no parent.
                lCategory.ID = GetRowValueInt(Table, "ID", Row);
                lCategory.Name = GetRowValueStr(Table, "Name", Row);
                lCategory.ParentID = GetRowValueInt(Table, "ParentID", Row, -1);
                // A freshly built model is marked unchanged, since it mirrors the stored row.
                lCategory.IsChanged = false;

                return lCategory;
            }
            catch
            {
                throw;
            }
        }

        #endregion End of Private Methods
    }
}
