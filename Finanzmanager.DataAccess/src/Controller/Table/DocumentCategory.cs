/*
 * Loads, writes and deletes document categories held as CategoryBase objects with Parent and
 * Children links. GetAll reads the table sorted by name and builds the tree in memory. Delete
 * walks that tree through GetChildIDs, removes each affected document through the Document
 * controller and then the category rows. Insert and Update store ParentID from the Parent object,
 * with 0 for a top-level entry.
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
    public class DocumentCategory : ControllerBase, IDocumentCategory, ITableBase
    {
        #region Constructor

        public DocumentCategory(IUnityContainer Unity)
            : base(Unity)
        {
        }

        #endregion End of Constructor

        /// <summary>
        /// Liest alle Kategoreinen aus
        /// </summary>
        public List<CategoryBase> GetAll()
        {
            try
            {
                List<CategoryBase> DocumentCategories = new List<CategoryBase>();
                // Sorting by Name makes both the returned list and each Children list
                // alphabetical, since children are added in this order.
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Order By Name", DatabaseInfo.TN_DocumentCategories));

                if(lDataSet != null && lDataSet.Tables.Count != 0)
                {
                    List<CategoryBase> DocCatch = new List<CategoryBase>();

                    foreach(DataRow lRow in lDataSet.Tables[0].Rows)
                    {
                        CategoryBase DocumentCategory = new CategoryBase();
                        DocumentCategory.ID = GetRowValueInt(lDataSet.Tables[0], "ID", lRow);
                        DocumentCategory.Name = GetRowValueStr(lDataSet.Tables[0], "Name", lRow);
                        // ParentID is read without an explicit fallback; only values above 0 are
                        // treated as a parent below.
                        DocumentCategory.ParentID = GetRowValueInt(lDataSet.Tables[0], "ParentID", lRow);
                        DocumentCategory.IsChanged = false;

                        // Rows with an ID not above 0 are left out of the tree.
                        if(DocumentCategory.ID > 0)
                        {
                            DocCatch.Add(DocumentCategory);
                        }
                    }

                    // Linking is a second pass, so a parent sorted after its child is still found.
                    // Every category is added to the flat result, so a child appears both at top
                    // level and in its parent's Children.
                    foreach(CategoryBase Category in DocCatch)
                    {
                        // ParentID > 0 keeps top-level entries, stored with ParentID 0, from being
                        // taken as children.
                        List<CategoryBase> lChildren = DocCatch.FindAll(lCategory => lCategory.ParentID > 0 && lCategory.ParentID == Category.ID);

                        if(lChildren != null && lChildren.Count > 0)
                        {
                            foreach(CategoryBase lchild in lChildren)
                            {
                                lchild.Parent = Category;
                                lchild.IsChanged = false;
                                Category.Children.Add(lchild);
                            }
                        }

                        DocumentCategories.Add(Category);
                    }
                }

                return DocumentCategories;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// aktualisiert eine Kategorie
        /// </summary>
        public bool Update(CategoryBase Category)
        {
            try
            {
                if(Category == null)
                    return false;

                List<UpdateValue.Value> lUpdateValues = new List<UpdateValue.Value>()
                {
                    new UpdateValue.Value() { Column = "Name", NewValue = Category.Name },
                    new UpdateValue.Value() { Column = "ParentID", NewValue = Category.Parent != null ? Category.Parent.ID : 0 }
                };

                List<UpdateValue> lUpdateValueLine = new List<UpdateValue>()
                {
                    new UpdateValue()
                    {
                        Where = string.Format("ID = {0}",Category.ID),
                        Content = lUpdateValues
                    }
                };

                bool l = TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentCategories }, lUpdateValueLine);

                // IsChanged is cleared only when UpdateLine reports success.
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
        /// Löscht eine Kategorie und alle Kinder, falls vorhanden.
        /// </summary>
        public bool Delete(CategoryBase Category)
        {
            try
            {
                if(Category == null)
                    return false;

                using(Main main = Unity.Resolve<Main>())
                {
                    // All documents are loaded once and then matched against each category ID in
                    // memory.
                    List<Model.Document> Documents = Unity.Resolve<Main>().Document.GetAll();

                    // The list holds the category itself plus all its descendants, so the whole
                    // subtree is removed.
                    List<int> ChildIDs = GetChildIDs(Category);

                    foreach(int ID in ChildIDs)
                    {
                        // Documents without a category never match and are left alone.
                        List<Model.Document> llDocuments = Documents.FindAll(lDocument => lDocument.Category != null && lDocument.Category.ID == ID);

                        if(llDocuments != null && llDocuments.Count > 0)
                        {
                            foreach(Model.Document lDocument in llDocuments)
                            {
                                // Each document goes through Document.Delete, which also removes
                                // its booking relations and content row.
                                main.Document.Delete(lDocument);
                            }
                        }

                        // Delete reports true once the loop finishes; the per-row DeleteLine
                        // results do not affect it.
                        TableManager.DeleteLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentCategories }, string.Format("ID = {0}", ID));
                    }
                }

                return true;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// fügt eine neue Dokumentenkategorie in das System ein
        /// </summary>
        public bool Insert(CategoryBase Category)
        {
            try
            {
                if(Category == null)
                    return false;

                // The columns are untyped, so they take the DataTable default type.
                DataTable lTable = new DataTable();
                DataRow lRow = lTable.NewRow();

                lTable.Columns.Add("ParentID");
                lRow["ParentID"] = Category.Parent != null ? Category.Parent.ID : 0;

                lTable.Columns.Add("Name");
                lRow["Name"] = Category.Name;

                lTable.Rows.Add(lRow);

                if(lTable.Rows.Count <= 0)
                    return true;

                int lNewID = 0;

                // On failure the method returns false and leaves ID and IsChanged unchanged.
                if(!TableManager.InsertLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentCategories }, lTable, ref lNewID))
                {
                    return false;
                }

                // The database-assigned ID is copied back so the object can be used for later
                // updates and deletes.
                Category.ID = lNewID;
                Category.IsChanged = false;
            }
            catch
            {
                throw;
            }
            return true;
        }

        /// <summary>
        /// gibt alle Untereinträge einer dokumentenkategorie als IDs zurück
        /// </summary>
        private List<int> GetChildIDs(CategoryBase Category)
        {
            // Collects IDs depth first: the category, then each child followed by that child's
            // descendants, with Contains checks dropping duplicates. For category 1 with children
            // 2 and 3, where 2 has child 4, the result is [1, 2, 4, 3]. The walk relies on
            // Children being filled, as GetAll does; an object built elsewhere yields only its own
            // ID.
            List<int> Categories = new List<int>();

            if(!Categories.Contains(Category.ID))
                Categories.Add(Category.ID);

            Category.Children.ForEach(lCategory =>
            {
                if(!Categories.Contains(lCategory.ID))
                    Categories.Add(lCategory.ID);

                if(Category.Children != null && Category.Children.Count > 0)
                {
                    GetChildIDs(lCategory).ForEach(lID =>
                    {
                        if(!Categories.Contains(lID))
                            Categories.Add(lID);
                    });
                }
            });

            return Categories;
        }

        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new System.NotSupportedException("Not implemented!!!");
        }
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new System.NotSupportedException("Not implemented!!!");
        }
    }
}
