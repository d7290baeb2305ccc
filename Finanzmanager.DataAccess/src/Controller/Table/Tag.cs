/*
 * Manages tags in the table named by DatabaseInfo.TN_Tags, and their links to other items through
 * the TagRelation member of a Main resolved from the Unity container. Tags are looked up by name
 * or ID and inserted only when no tag of that name exists; they are deleted only after their
 * relations are removed. Inserts, deletes and updates report through RaiseJournalInfoEventTag.
 * Given a non-empty tag list, SaveRelations first makes sure each tag has a stored ID. It then
 * adds and removes relations so the item ends up linked to exactly those tags.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.Practices.Unity;

namespace Finanzmanager.DataAccess.Controller.Table
{
    public class Tag : ControllerBase, Contract.Table.ITag
    {
        public Tag(IUnityContainer Unity) : base(Unity)
        {
        }

        /// <summary>
        /// Gives one model per row with only ID and Name; IsChanged is cleared last, so loaded tags
        /// start out unmodified.
        /// </summary>
        private List<Model.Tag> ToTag(DataTable Table)
        {
            try
            {
                List<Model.Tag> llstReturn = new List<Model.Tag>();
                foreach (DataRow lDataRow in Table.Rows)
                {
                    Model.Tag lRow = new Model.Tag();
                    lRow.ID = GetRowValueInt(Table, "ID", lDataRow, 0);
                    lRow.Name = GetRowValueStr(Table, "Name", lDataRow, string.Empty);
                    lRow.IsChanged = false;
                    llstReturn.Add(lRow);
                }
                return llstReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToTag]", ex);
            }
        }

        private DataTable ToDataTable(List<Model.Tag> Values)
        {
            try
            {
                DataTable ldtReturn = new DataTable();
                foreach (Model.Tag lTag in Values)
                {
                    DataRow ldrRow = ldtReturn.NewRow();
                    ldtReturn.Rows.Add(ldrRow);
                    FillDataRow(lTag, ref ldrRow);
                }

                return ldtReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }

        private DataTable ToDataTable(Model.Tag Value)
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
        /// Name is the only column written, so inserts leave the ID to the database and updates
        /// never change it.
        /// </summary>
        private bool FillDataRow(Model.Tag Value, ref DataRow DataRow)
        {
            try
            {
                if (!DataRow.Table.Columns.Contains("Name"))
                {
                    DataRow.Table.Columns.Add("Name", typeof(string));
                }
                DataRow["Name"] = Value.Name;
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FillDataRow]", ex);
            }
        }

        /// <summary>
        /// Returns all tags, or an empty list when the table has none; failures come back wrapped
        /// with the function name.
        /// </summary>
        public List<Model.Tag> GetAll()
        {
            try
            {
                List<Model.Tag> llstReturn = new List<Model.Tag>();
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0}", DatabaseInfo.TN_Tags));
                if (lDataSet.Tables[0].Rows.Count > 0)
                {
                    llstReturn = ToTag(lDataSet.Tables[0]);
                }
                return llstReturn;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [GetAll]", ex);
            }
        }

        /// <summary>
        /// Looks a tag up by ID when useId is true and by name otherwise; a null Name is searched
        /// as the empty string. For example, ID 5 gives "Where id = 5" and name it's gives "Where
        /// Name = 'it''s'". When several rows match, the last one is returned; no match or a null
        /// tag gives null.
        /// </summary>
        public Model.Tag Get(Model.Tag tag, bool useId = false)
        {
            try
            {
                if (tag == null) return null;
                string lsWhereClause = string.Format("Where {0}", useId ? string.Format("id = {0}", tag.ID) : string.Format("Name = '{0}'", (tag.Name ?? string.Empty).Replace("'", "''")));
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} {1}", DatabaseInfo.TN_Tags, lsWhereClause));
                if (lDataSet.Tables[0].Rows.Count > 0)
                {
                    return ToTag(lDataSet.Tables[0]).Last();
                }
                return null;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Get (Model.Tag tag, bool useId = false)]", ex);
            }
        }

        public Model.Tag Get(string Name)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// A null tag gives false. If a tag with the same name is already stored with a positive
        /// ID, the caller's reference is replaced by that tag and nothing is inserted, so this path
        /// never adds a second tag of that name.
        /// </summary>
        public bool Insert(ref Model.Tag Tag)
        {
            try
            {
                if (Tag == null) return false;
                Model.Tag tmp = Get(Tag);
                if (tmp != null && tmp.ID > 0)
                {
                    Tag = tmp;
                    return true;
                }
                DataTable ldt = ToDataTable(Tag);

                if (ldt.Rows.Count <= 0) return true;

                int intReturn = 0;
                // InsertLine's ref argument receives the new row's ID, which is copied into
                // Tag.ID; a false result throws rather than returning false.
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_Tags }, ldt, ref intReturn))
                {
                    throw new Exception("Unable to create new tag");
                }

                Tag.ID = intReturn;

                RaiseJournalInfoEventTag(Tag, null, "");
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Insert (Tag As Model.Tag)]", ex);
            }
        }

        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }

        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            throw new NotSupportedException("Not implemented!!!");
        }

        /// <summary>
        /// A null tag counts as deleted. Relations to the tag are removed first, so none is left
        /// pointing at a removed ID, and Main is disposed right after. A false DeleteLine result
        /// throws.
        /// </summary>
        public bool Delete(Model.Tag tag)
        {
            try
            {
                if (tag == null) return true;

                using (Main lMain = IUnityContainer.Resolve<Main>())
                {
                    lMain.TagRelation.Delete(tag);
                }

                if (!TableManager.DeleteLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_Tags }, string.Format("ID = {0}", tag.ID)))
                {
                    throw new Exception("Unable to delete tag!");
                }
                RaiseJournalInfoEventTag(tag, null, "");
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Delete (Tag As Model.Tag)]", ex);
            }
        }

        /// <summary>
        /// Null or empty Tags returns true and leaves existing relations untouched. Only relations
        /// of AssociatedItemType for AssociatedItemId are considered, and they are loaded once,
        /// before any relation is added.
        /// </summary>
        public bool SaveRelations(int AssociatedItemId, Model.TagRelation.EAssociatedItemType AssociatedItemType, List<Model.Tag> Tags)
        {
            try
            {
                if (Tags == null || Tags.Count <= 0) return true;

                using (Main lMain = IUnityContainer.Resolve<Main>())
                {
                    List<Model.TagRelation> llststRelations = lMain.TagRelation.GetAll(AssociatedItemType).FindAll((Model.TagRelation lTagRelation) =>
                    {
                        return lTagRelation.AssociatedItemID == AssociatedItemId;
                    });
                    foreach (Model.Tag tag in Tags)
                    {
                        if (tag.ID <= 0)
                        {
                            // A foreach variable cannot be passed by ref, so the tag goes through
                            // a local. Insert may point that local at an already stored tag of the
                            // same name, and the result is handed to tag.Update.
                            Model.Tag tmpTag = tag;
                            if (!Insert(ref tmpTag))
                            {
                                throw new Exception(string.Format("Could not save new tag: {0}", tag.Name));
                            }
                            tag.Update(tmpTag);
                        }

                        // A relation needs a positive TagID, so this throws if the tag still has
                        // none.
                        if (tag.ID <= 0)
                        {
                            throw new Exception("No active tag: " + tag.Name);
                        }
                        // A relation is added only when none exists for this TagID and item, so
                        // repeated calls do not duplicate links.
                        if (llststRelations.Find((Model.TagRelation lTagRelation) =>
                        {
                            return lTagRelation.TagID == tag.ID && lTagRelation.AssociatedItemID == AssociatedItemId;
                        }) == null)
                        {
                            Model.TagRelation lTagRelation = new Model.TagRelation { TagID = tag.ID, AssociatedItemID = AssociatedItemId };
                            lTagRelation.AssociatedItemType = AssociatedItemType;
                            if (!lMain.TagRelation.Insert(lTagRelation))
                            {
                                throw new Exception(string.Format("Could not save new TagRelation: {0}", tag.Name));
                            }
                        }
                    }

                    // Deletes each previously loaded relation whose TagID matches no tag's ID.
                    // Example: stored relations to tags 1 and 2, with Tags holding 2 and a new tag
                    // saved as 3, keep 2, add 3 and delete 1.
                    foreach (Model.TagRelation tagRelation in llststRelations)
                    {
                        if (Tags.Find((Model.Tag lTag) =>
                        {
                            return lTag.ID.Equals(tagRelation.TagID);
                        }) == null)
                        {
                            if (!lMain.TagRelation.Delete(tagRelation))
                            {
                                throw new Exception(string.Format("Could delete releation between tag and AssociatedItem: {0} <-> {1}", tagRelation.TagID, AssociatedItemId));
                            }
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [SaveRelations (AssociatedItemId As Int32, AssociatedItemType As TagRelation.EAssociatedItemType, Tags As List(Of Model.Tag))]", ex);
            }
        }

        /// <summary>
        /// A null tag throws. The stored tag with the same ID is read first and passed to the
        /// journal event alongside the new one. Only the Name column is written, to the rows
        /// matching where, and a false UpdateLine result returns without a journal event. Example:
        /// {ID 4, Name "Food"} with "ID = 4" renames row 4 to Food.
        /// </summary>
        public bool Update(Model.Tag tag, string where)
        {
            try
            {
                if (tag == null) throw new NullReferenceException("No tag was given!");

                Model.Tag oldTag = Get(tag, true);

                DataTable tag2UpdateValues = ToDataTable(new List<Model.Tag> { tag });
                List<Contracts.Publictypes.Database.UpdateValue> updateValues = new List<Contracts.Publictypes.Database.UpdateValue>();
                foreach (DataRow dr in tag2UpdateValues.Rows)
                {
                    Contracts.Publictypes.Database.UpdateValue lUpdateValuePeriodicalBooking = new Contracts.Publictypes.Database.UpdateValue();
                    foreach (DataColumn col in tag2UpdateValues.Columns)
                    {
                        lUpdateValuePeriodicalBooking.Content.Add(new Contracts.Publictypes.Database.UpdateValue.Value { Column = col.ColumnName, NewValue = dr[col] });
                        lUpdateValuePeriodicalBooking.Where = where;
                    }
                    updateValues.Add(lUpdateValuePeriodicalBooking);
                }

                if (updateValues.Count <= 0) return true;

                bool lblnReturn = TableManager.UpdateLine(DatabaseInfo.Connection, new Contracts.Publictypes.Database.Table { Name = DatabaseInfo.TN_Tags }, updateValues);
                if (!lblnReturn) return lblnReturn;

                RaiseJournalInfoEventTag(tag, oldTag, "");
                return true;
            }
            catch
            {
                throw;
            }
        }
    }
}
