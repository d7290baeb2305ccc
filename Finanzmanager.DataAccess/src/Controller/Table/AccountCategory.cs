/*
 * Reads, inserts, updates and deletes account categories in the category table through
 * TableManager and the shared DatabaseInfo.Connection. GetAll rebuilds the parent/child tree from
 * the flat ParentID column. Delete depends on that tree, because it walks the Children lists of
 * the passed category to collect every descendant ID. A ParentID of 0 marks a root category on
 * both read and write. Insert and Update clear IsChanged on success so the caller's object matches
 * the stored row, and each catch rethrows the exception unchanged.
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

    public class AccountCategory : ControllerBase, IAccountCategory
    {
        #region Constructor

        public AccountCategory(IUnityContainer Unity) : base(Unity)
        {
        }

        #endregion

        #region IAccountCategory Members

        /// <summary>
        /// Returns every category with an ID above 0, sorted by Name, as one flat list in which
        /// each item also carries its Parent and Children links. An empty list comes back when the
        /// read yields no table.
        /// </summary>
        public List<CategoryBase> GetAll()
        {
            try
            {
                List<CategoryBase> oAccountCategory = new List<CategoryBase>();
                DataSet            dsData           = TableManager.ReadTable(DatabaseInfo.Connection, String.Format("Select * From {0} Order By Name", DatabaseInfo.TN_AccountCategories));
                if (dsData != null && dsData.Tables.Count != 0)
                {
                    List<CategoryBase> oAllCategories = new List<CategoryBase>();
                    // Rows whose ID reads as 0 or less are dropped before linking, and a missing
                    // ID falls back to the default 0.
                    foreach (DataRow dr in dsData.Tables[0].Rows)
                    {
                        CategoryBase oItem = new CategoryBase
                                             {
                                                 ID       = GetRowValueInt(dsData.Tables[0], "ID",       dr, 0),
                                                 Name     = GetRowValueStr(dsData.Tables[0], "Name",     dr, ""),
                                                 ParentID = GetRowValueInt(dsData.Tables[0], "ParentID", dr, 0),
                                                 IsChanged= false
                                             };
                        if (oItem.ID > 0)
                        {
                            oAllCategories.Add(oItem);
                        }
                    }
                    // The second pass links the tree: for each category, every category whose
                    // ParentID equals its ID becomes one of its children. For example, rows (1,
                    // Auto, 0) and (2, Fuel, 1) give the list [Auto, Fuel] with Auto.Children =
                    // [Fuel] and Fuel.Parent = Auto. Children stay in the returned list as well,
                    // so callers see roots and nested items side by side.
                    foreach (CategoryBase Category in oAllCategories)
                    {
                        foreach (CategoryBase Children in oAllCategories.FindAll(delegate(CategoryBase lCategory)
                                                                                     {
                                                                                         // ParentID 0 means no parent, so a root is never
                                                                                         // attached as anyone's child.
                                                                                         return lCategory.ParentID > 0 && lCategory.ParentID == Category.ID;
                                                                                     }))
                        {
                            Children.Parent      = Category;
                            // Cleared again after Parent is assigned, so freshly loaded categories
                            // start out unmodified.
                            Children.IsChanged   = false;
                            Category.Children.Add(Children);
                        }
                        // Every category is added here in the Name order of the query, whether it
                        // is a root or a child.
                        oAccountCategory.Add(Category);
                    }
                }
                return oAccountCategory;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #region Update

        /// <summary>
        /// Writes the Name and parent reference of one category to the row with its ID. It returns
        /// false for null and otherwise returns UpdateLine's result, marking the object unchanged
        /// only when the write succeeded.
        /// </summary>
        public bool Update(CategoryBase Category)
        {
            try
            {
                if (Category == null)
                {
                    return false;
                }
                List<UpdateValue.Value> values = new List<UpdateValue.Value>
                {
                    new UpdateValue.Value
                    {
                        Column   = "Name",
                        NewValue = Category.Name
                    },
                    new UpdateValue.Value
                    {
                        Column   = "ParentID",
                        NewValue = Category.Parent != null ? Category.Parent.ID : 0
                    }
                };
                List<UpdateValue> UpdateValues = new List<UpdateValue>
                {
                    new UpdateValue
                    {
                        Where   = String.Format("ID={0}", Category.ID),
                        Content = values
                    }
                };

                var Result = TableManager.UpdateLine(DatabaseInfo.Connection, new Table
                                                                              {
                                                                                  Name = DatabaseInfo.TN_AccountCategories
                                                                              }, UpdateValues);
                if (Result)
                {
                    Category.IsChanged = false;
                }
                return Result;
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Delete

        /// <summary>
        /// Removes the category and every descendant reachable through its Children lists. For each
        /// ID it first deletes the accounts-table rows that refer to it by CategoryID, then the
        /// category row itself. The Children lists must be filled, as GetAll does, for
        /// subcategories to be included. It returns true once every delete has run, whatever the
        /// individual DeleteLine results were.
        /// </summary>
        public bool Delete(CategoryBase Category)
        {
            try
            {
                if (Category == null)
                {
                    return false;
                }
                // IDs come parent first, so category 1 with child 2 and grandchild 3 is deleted in
                // the order 1, 2, 3.
                List<int> oCategoryIDsToDelete = GetChildIDs(Category);
                foreach (int id in oCategoryIDsToDelete)
                {
                    TableManager.DeleteLine(DatabaseInfo.Connection, new Table
                                                                     {
                                                                         Name = DatabaseInfo.TN_Accounts
                                                                     }, String.Format("CategoryID='{0}'", id));
                    TableManager.DeleteLine(DatabaseInfo.Connection, new Table
                                                                     {
                                                                         Name = DatabaseInfo.TN_AccountCategories
                                                                     }, String.Format("ID={0}", id));
                }
                return true;
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Insert

        /// <summary>
        /// Inserts one row with ParentID and Name. InsertLine hands back the database-assigned ID
        /// through its ref argument, and that ID is stored into the category, which then counts as
        /// unchanged. Null input returns false, and a failed insert returns false and leaves the ID
        /// as it was.
        /// </summary>
        public bool Insert(CategoryBase Category)
        {
            try
            {
                if (Category == null)
                {
                    return false;
                }
                DataTable dtFilter = new DataTable();

                DataRow   drNewRow = dtFilter.NewRow();

                dtFilter.Columns.Add("ParentID");
                // 0 stands for a root category, the same convention Update uses.
                drNewRow["ParentID"] = Category.Parent != null ? Category.Parent.ID : 0;

                dtFilter.Columns.Add("Name");
                drNewRow["Name"]     = Category.Name;

                dtFilter.Rows.Add(drNewRow);

                if (dtFilter.Rows.Count <= 0)
                {
                    return true;
                }

                // Filled by InsertLine with the new row's ID.
                int id = 0;
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table
                                                                      {
                                                                          Name = DatabaseInfo.TN_AccountCategories
                                                                      }, dtFilter, ref id))
                {
                    return false;
                }
                Category.ID        = id;
                Category.IsChanged = false;
                return true;
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region DeleteAll

        /// <summary>
        /// Empties the category table, since the condition matches every row that has an ID, and
        /// returns DeleteLine's result.
        /// </summary>
        public bool DeleteAll()
        {
            try
            {
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table
                                                                        {
                                                                            Name = DatabaseInfo.TN_AccountCategories
                                                                        }, "ID IS NOT NULL");
            }
            catch
            {
                throw;
            }
        }

        #endregion
        #region Helper functions

        /// <summary>
        /// Collects the ID of Category and then, recursively through Children, the ID of every
        /// descendant, depth first, listing each ID once. For example, A(1) with children B(2) and
        /// D(4), where B has child C(3), yields [1, 2, 3, 4].
        /// </summary>
        private List<Int32> GetChildIDs(CategoryBase Category)
        {
            List<Int32> Categories = new List<Int32>();
            if (!Categories.Contains(Category.ID))
            {
                Categories.Add(Category.ID);
            }
            Category.Children.ForEach(delegate(CategoryBase lCategory)
                                      {
                                          if (!Categories.Contains(lCategory.ID))
                                          {
                                              Categories.Add(lCategory.ID);
                                          }
                                          if (Category.Children != null && Category.Children.Count > 0)
                                          {
                                              // The recursive call returns the child's own
                                              // subtree, and the Contains check drops IDs already
                                              // present, so a category reached twice is deleted
                                              // only once.
                                              GetChildIDs(lCategory).ForEach(delegate(int lID)
                                                                             {
                                                                                 if (!Categories.Contains(lID))
                                                                                 {
                                                                                     Categories.Add(lID);
                                                                                 }
                                                                             });
                                          }
                                      });
            return Categories;
        }

        #endregion

        /// <summary>
        /// Column-wise updates are not offered for categories, so this method and UpdateColumns
        /// both throw NotSupportedException.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new System.NotSupportedException("Not implemented!!!");
        }
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new System.NotSupportedException("Not implemented!!!");
        }

        #endregion
    }
}
