/*
 * Stores documents in two tables: metadata rows in the documents table, and file bytes in a
 * separate document-files table keyed by DocumentID. GetAll attaches each document's category from
 * the list returned by IDocumentCategory, resolved from the Unity container, while GetFileContent
 * reads the bytes on demand. Insert writes the metadata row first to get the new ID, then stores
 * the content under it. Update rewrites metadata and optionally content, and Delete removes
 * booking relations, the metadata row and then the content row. Insert and Update throw when a
 * table write fails, so they only ever return true.
 */
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.DataAccess.Contract;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Model;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Data;

namespace Finanzmanager.DataAccess.Controller.Table
{
    using Table = Finanzmanager.Contracts.Publictypes.Database.Table;
    /// <summary>
    /// konkretes Untermodul für den Zugriff auf die Datenquelle
    /// </summary>
    public class Document : ControllerBase, IDocument, ITableBase
    {
        #region Constructor

        public Document(IUnityContainer Unity)
            : base(Unity)
        {
        }

        #endregion End of Constructor

        /// <summary>
        /// Liest alle Dokumente der Datenquelle aus
        /// </summary>
        public List<Model.Document> GetAll()
        {
            try
            {
                List<Model.Document> Documents = new List<Model.Document>();
                // Categories are loaded once before the loop, so every document looks up its
                // category in memory.
                List<CategoryBase> DocumentCategories = Unity.Resolve<IDocumentCategory>().GetAll();

                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0}",
                    DatabaseInfo.TN_Documents));

                if(lDataSet != null && lDataSet.Tables.Count != 0)
                {
                    DataTable lTable = lDataSet.Tables[0];

                    foreach(DataRow lRow in lTable.Rows)
                    {
                        Model.Document Document = new Model.Document();

                        Document.ID = GetRowValueInt(lTable, "ID", lRow);
                        Document.Name = GetRowValueStr(lTable, "Name", lRow);
                        Document.Notice = GetRowValueStr(lTable, "Notice", lRow);
                        // A missing creation date falls back to the current time at read, not a
                        // stored value.
                        Document.CreatedOn = GetRowValueDate(lTable, "CreatedOn", lRow, DateTime.Now);
                        Document.FileName = GetRowValueStr(lTable, "FileName", lRow);
                        Document.FileType = GetRowValueStr(lTable, "FileType", lRow);
                        Document.IsFileShortcut = GetRowValueBool(lTable, "IsFileShortcut", lRow, false);
                        Document.VirtualFolderId = GetRowValueInt(lTable, "VirtualFolderID", lRow, 0);
                        // Length is read directly from the row: DBNull becomes 0, and any other
                        // value is converted to long.
                        Document.Lenght = Convert.ToInt64(lRow["Length"].GetType().Equals(typeof(DBNull)) ?
                            0 : Convert.ToInt64(lRow["Length"]));

                        int CategoryID = GetRowValueInt(lTable, "CategoryID", lRow);

                        // With no categories loaded, Category stays null. Find also gives null
                        // when CategoryID matches no category.
                        if(DocumentCategories != null && DocumentCategories.Count > 0)
                        {
                            Document.Category = DocumentCategories.Find(lCategory => lCategory.ID == CategoryID);
                        }

                       Document.IsChanged = false;

                        // Rows whose ID is not above 0 are dropped from the result.
                        if(Document.ID > 0)
                        {
                            Documents.Add(Document);
                        }
                    }
                }

                return Documents;
            }
            catch(Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the Content bytes of the first row stored for the document. It gives null when
        /// there is no such row or the stored value is DBNull. Identifiers are quoted with
        /// backticks in the query.
        /// </summary>
        public byte[] GetFileContent(int DocumentId)
        {
            try
            {
                List<CategoryBase> DocumentCategories = Unity.Resolve<IDocumentCategory>().GetAll();

                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select `Content` From `{0}` Where `DocumentID` = {1}",
                    DatabaseInfo.TN_DocumentFiles, DocumentId));

                if(lDataSet != null && lDataSet.Tables.Count != 0)
                {
                    foreach(DataRow lRow in lDataSet.Tables[0].Rows)
                    {
                        // The return inside the loop means only the first matching row is ever
                        // used.
                        return lRow["Content"].GetType().Equals(typeof(DBNull)) ?
                            null : (byte[])lRow["Content"];
                    }
                }

                return null;
            }
            catch(Exception)
            {
                throw;
            }
        }

        #region Insert, Update, Delete

        /// <summary>
        /// fügt ein neues Dokument in die Datenquelle
        /// </summary>
        public bool Insert(Model.Document Document)
        {
            try
            {
                // A null document is treated as nothing to insert and reports true.
                if(Document == null)
                    return true;

                // A category with a positive ID is required; otherwise the call throws before
                // anything is written.
                if(Document.Category == null || Document.Category.ID <= 0)
                {
                    throw new Exception("No category set!!");
                }

                DataTable lTable = new DataTable();
                DataRow lRow = lTable.NewRow();

                lTable.Rows.Add(lRow);

                lTable.Columns.Add("Name", typeof(string));
                lTable.Columns.Add("Length", typeof(long));
                lTable.Columns.Add("Notice", typeof(string));
                lTable.Columns.Add("FileName", typeof(string));
                lTable.Columns.Add("FileType", typeof(string));
                lTable.Columns.Add("CategoryID", typeof(string));
                lTable.Columns.Add("CreatedOn", typeof(DateTime));
                lTable.Columns.Add("IsFileShortcut", typeof(bool));
                lTable.Columns.Add("VirtualFolderID", typeof(int));

                // ID is left out so the database assigns it, and the new value comes back through
                // lNewID below.
                lRow["Name"] = Document.Name;
                lRow["Length"] = Document.Lenght;
                lRow["Notice"] = Document.Notice;
                lRow["FileName"] = Document.FileName;
                lRow["FileType"] = Document.FileType;
                lRow["CreatedOn"] = Document.CreatedOn;
                lRow["CategoryID"] = Document.Category.ID;
                lRow["IsFileShortcut"] = Document.IsFileShortcut;
                lRow["VirtualFolderID"] = Document.VirtualFolderId;

                if(lTable.Rows.Count <= 0)
                    return true;

                int lNewID = 0;

                if(!TableManager.InsertLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_Documents }, lTable, ref lNewID))
                {
                    throw new Exception("Unable to create new document in table!");
                }

                // The new ID is assigned before the content insert, which needs a positive
                // DocumentID. The metadata row is already written at this point, so an exception
                // from InsertFileContent leaves that row in place.
                Document.ID = lNewID;
                Document.IsChanged = false;

                return InsertFileContent(Document.ID, Document.Content);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Aktualisiert ein Dokument
        /// </summary>
        public bool Update(Model.Document Document, bool UpdateFileContent = true)
        {
            try
            {
                // A null document is treated as nothing to update and reports true.
                if(Document == null)
                    return true;

                if(Document.Category == null || Document.Category.ID <= 0)
                {
                    throw new Exception("No category set!!");
                }

                // Every metadata column is rewritten, not only the changed ones.
                List<UpdateValue.Value> lUpdateValue = new List<UpdateValue.Value>();
                lUpdateValue.Add(new UpdateValue.Value() { Column = "Name", NewValue = Document.Name });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "Notice", NewValue = Document.Notice });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "Length", NewValue = Document.Lenght });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "FileName", NewValue = Document.FileName });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "FileType", NewValue = Document.FileType });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "CreatedOn", NewValue = Document.CreatedOn });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "CategoryID", NewValue = Document.Category.ID });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "IsFileShortcut", NewValue = Document.IsFileShortcut });
                lUpdateValue.Add(new UpdateValue.Value() { Column = "VirtualFolderID", NewValue = Document.VirtualFolderId });

                List<UpdateValue> lUpdateValueLine = new List<UpdateValue>()
                {
                    new UpdateValue()
                    {
                        // The row is selected by the document's own ID.
                        Where = string.Format("ID = {0}",Document.ID),
                        Content = lUpdateValue
                    }
                };

                if(!TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_Documents }, lUpdateValueLine))
                {
                    throw new Exception("Unable to update document in table!");
                }

                // IsChanged is cleared before the content step, so a later exception there leaves
                // the model unflagged.
                Document.IsChanged = false;

                // The parameter shadows the method name, so `this.` is needed to call the method.
                // Passing false leaves the files table untouched, e.g. for metadata-only edits.
                if(UpdateFileContent)
                    return this.UpdateFileContent(Document.ID, Document.Content);
                else
                    return true;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Löscht ein Dokument
        /// </summary>
        public bool Delete(Model.Document Document)
        {
            try
            {
                // Unlike Insert and Update, a null document here returns false.
                if(Document == null)
                    return false;

                // Booking relations are removed first through Main, which is disposed when the
                // block ends. Then the metadata row and finally the content row are deleted.
                using(Main main = Unity.Resolve<Main>())
                {
                    // löschen der Relationen zu diesem Dokument
                    main.Booking.RemoveDocumentRelations(Document.ID);
                }

                if(!TableManager.DeleteLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_Documents }, string.Format("ID = {0}",Document.ID)))
                {
                    throw new Exception("Unable to delete document!");
                }

                // The result of deleting the content row is what Delete returns.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentFiles }, string.Format("DocumentID = {0}", Document.ID));
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Aktualisiert die Datei zu einem Dokument
        /// </summary>
        public bool UpdateFileContent(int DocumentId, byte[] Content)
        {
            // A positive ID is required because the content row is found by DocumentID.
            if(DocumentId <= 0)
                throw new Exception("Unable to update document content beacuse document id is lower than 0!");

            List<UpdateValue.Value> lUpdateValue = new List<UpdateValue.Value>();
            lUpdateValue.Add(new UpdateValue.Value() { Column = "Content", NewValue = Content });

            List<UpdateValue> lUpdateValueLine = new List<UpdateValue>()
            {
                new UpdateValue()
                {
                    // Only the existing content row for this document is targeted; no row is
                    // inserted here.
                    Where = string.Format("DocumentID = {0}",DocumentId),
                    Content = lUpdateValue
                }
            };

            // A failed update throws, so the method returns true whenever it completes.
            if(!TableManager.UpdateLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentFiles }, lUpdateValueLine))
            {
                 throw new Exception("Unable to update document content in table!");
            }

            return true;
        }

        /// <summary>
        /// fügt die Daten zu einem Dokument in die Datenbank ein
        /// </summary>
        private bool InsertFileContent(int DocumentId, byte[] Content)
        {
            // Called from Insert after the metadata row exists, so the ID comes from that insert.
            if(DocumentId <= 0)
                throw new Exception("Unable to save document content beacuse document id is lower than 0!");

            DataTable lTable = new DataTable();
            DataRow lRow = lTable.NewRow();

            lTable.Rows.Add(lRow);

            lTable.Columns.Add("DocumentID", typeof(int));
            lTable.Columns.Add("Content", typeof(byte[]));

            lRow["DocumentID"] = DocumentId;
            lRow["Content"] = Content;

            if(lTable.Rows.Count <= 0)
                return true;

            // This InsertLine overload takes no ref ID, because the content row is keyed by
            // DocumentID.
            if(!TableManager.InsertLine(DatabaseInfo.Connection, new Table() { Name = DatabaseInfo.TN_DocumentFiles }, lTable))
            {
                throw new Exception("Unable to create new document content in table!");
            }

            return true;
        }

        #endregion End of Insert, Update, Delete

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
