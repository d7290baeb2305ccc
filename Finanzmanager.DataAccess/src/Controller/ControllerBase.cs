using Finanzmanager.Contracts.Database;
using Finanzmanager.DataAccess.Contract;
using Microsoft.Practices.Unity;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using Finanzmanager.Utilities;
using System;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using System.Diagnostics;
using System.Linq;
using Finanzmanager.Contracts.Repository;

namespace Finanzmanager.DataAccess.Controller
{
    /// <summary>
    /// Class provide the base functionality to run a checkup on a database
    /// </summary>
    public class ControllerBase : IControllerBase, IDisposable
    {

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.
        /// <summary>
        /// Gets the table manager
        /// </summary>
        public ITable TableManager
        {
            get
            {
                // Resolved on each access, so a controller always uses the ITable currently
                // registered.
                return IUnityContainer.Resolve<ITable>();
            }
        }
        /// <summary>
        /// Gets a instance of the database information class
        /// </summary>
        public DatabaseInfo DatabaseInfo
        {
            get
            {
                // Resolved on each access. Connection strings therefore follow whichever
                // DatabaseInfo is registered when the query runs.
                return IUnityContainer.Resolve<DatabaseInfo>();
            }
        }
        /// <summary>
        /// Gets an instance of the unity container injected by the constructor
        /// </summary>
        public IUnityContainer IUnityContainer { get; }
        protected IUnityContainer Unity => IUnityContainer;

        public ControllerBase(IUnityContainer Unity)
        {
            IUnityContainer = Unity;
        }
        #endregion
        #region Method 
        /// <summary>
        /// Returns a row value as integer
        /// </summary> 
        /// <param name="Table">Data table with the data of each row</param>
        /// <param name="ColumnName">Name of column</param>
        /// <param name="Row">Data row with the data of the column</param>
        /// <param name="DefaultValue">Default value for the return value</param>
        /// <returns>Returns the row value as integer</returns>
        protected int GetRowValueInt(DataTable Table, string ColumnName, DataRow Row, int DefaultValue = 0)
        {
            // GetRowValue returns null for a missing column and for DBNull, so both fall back to
            // DefaultValue.
            object Value = GetRowValue(Table, ColumnName, Row);
            if (Value == null)
            {
                return DefaultValue;
            }

            // Non-numeric text gets the default instead of throwing. Numeric values outside the
            // int range still make Convert.ToInt32 throw.
            if (!Common.IsNumeric(Value))
            {
                return DefaultValue;
            }

            return Convert.ToInt32(Value);
        }
        /// <summary>
        /// Returns a row value as string
        /// </summary> 
        /// <param name="Table">Data table with the data of each row</param>
        /// <param name="ColumnName">Name of column</param>
        /// <param name="Row">Data row with the data of the column</param>
        /// <param name="DefaultValue">Default value for the return value</param>
        /// <returns>Returns the row value as string</returns>
        protected string GetRowValueStr(DataTable Table, string ColumnName, DataRow Row, string DefaultValue = "")
        {
            object Value = GetRowValue(Table, ColumnName, Row);
            if (Value == null)
            {
                return DefaultValue;
            }
            // An empty string counts as missing, so an empty stored text becomes DefaultValue
            // instead of "".
            if (string.IsNullOrEmpty(Value.ToString()))
            {
                return DefaultValue;
            }

            return Value.ToString();
        }
        /// <summary>
        /// Returns a row value as decimal
        /// </summary> 
        /// <param name="Table">Data table with the data of each row</param>
        /// <param name="ColumnName">Name of column</param>
        /// <param name="Row">Data row with the data of the column</param>
        /// <param name="DefaultValue">Default value for the return value</param>
        /// <returns>Returns the row value as decimal</returns>
        protected decimal GetRowValueDec(DataTable Table, string ColumnName, DataRow Row, decimal DefaultValue = 0m)
        {
            object Value = GetRowValue(Table, ColumnName, Row);
            if (Value == null)
            {
                return DefaultValue;
            }

            if (!Common.IsNumeric(Value))
            {
                return DefaultValue;
            }

            return Convert.ToDecimal(Value);
        }
        /// <summary>
        /// Returns a row value as date time
        /// </summary> 
        /// <param name="Table">Data table with the data of each row</param>
        /// <param name="ColumnName">Name of column</param>
        /// <param name="Row">Data row with the data of the column</param>
        /// <param name="DefaultValue">Default value for the return value</param>
        /// <returns>Returns the row value as date time</returns>
        protected DateTime GetRowValueDate(DataTable Table, string ColumnName, DataRow Row, DateTime DefaultValue)
        {
            object Value = GetRowValue(Table, ColumnName, Row);
            if (Value == null)
            {
                return DefaultValue;
            }

            // Values that Common.IsDate rejects fall back to DefaultValue rather than throwing.
            if (!Common.IsDate(Value))
            {
                return DefaultValue;
            }

            return Convert.ToDateTime(Value);
        }
        /// <summary>
        /// Returns a row value as boolean
        /// </summary> 
        /// <param name="Table">Data table with the data of each row</param>
        /// <param name="ColumnName">Name of column</param>
        /// <param name="Row">Data row with the data of the column</param>
        /// <param name="DefaultValue">Default value for the return value</param>
        /// <returns>Returns the row value as boolean</returns>
        protected bool GetRowValueBool(DataTable Table, string ColumnName, DataRow Row, bool DefaultValue = false)
        {
            object Value = GetRowValue(Table, ColumnName, Row);
            if (Value == null)
            {
                return DefaultValue;
            }
            // Non-empty text that is not "True" or "False", such as "1", makes Convert.ToBoolean
            // throw for strings. Numeric types convert as nonzero = true.
            if (string.IsNullOrEmpty(Value.ToString()))
            {
                return DefaultValue;
            }

            return Convert.ToBoolean(Value);
        }
        /// <summary>
        /// Return a full qualified where query string
        /// </summary>
        /// <param name="Query">Where query string</param>
        /// <returns>Return the where query string</returns>
        protected string CreateWhereQuery(string Query, bool StartWithWhitespace = true)
        {
            string sResult = string.Empty;
            // Query must not be null, because Trim is called on it. Whitespace-only input gives
            // just the optional trailing space.
            if (!string.IsNullOrEmpty(Query.Trim()))
            {
                // The check is case-sensitive, so only an exact "Where" prefix is stripped. For
                // example, "Where ID=1" becomes " ID=1", and then "Where ID=1 ".
                if (Query.StartsWith("Where"))
                {
                    Query = Query.Substring(5);
                }

                if (!Query.StartsWith(" "))
                {
                    sResult = "Where " + Query;
                }
                else
                {
                    sResult = "Where" + Query;
                }
            }

            // The trailing space lets the caller append the next clause directly.
            return sResult + (StartWithWhitespace ? " " : "");
        }
        /// <summary>
        /// Triggers a event for an journal entry
        /// </summary>
        /// <param name="Booking">Booking for the journal entry</param>
        /// <param name="Action">Which db action has been taken</param>
        /// <returns>Returns true if a journal entry should be created otherwise false</returns>
        protected bool RaiseJournalInfoEventBooking(Booking Booking, string Action = "")
        {
            try
            {
                if (String.IsNullOrEmpty(Action))
                {
                    // When no action is given, it is read from the calling method's name on the
                    // stack. This ties journal output to the method names in this assembly.
                    Action = GetJournalAction();                     
                }

                if (!string.IsNullOrEmpty(Action))
                {
                    // This resolves Main from the container, so the event only reaches subscribers
                    // of the Main instance that Unity returns.
                    IUnityContainer.Resolve<Main>().RaiseJournalInfoEvent(new Dictionary<string, string>()
                    {{ "id", Booking.ID.ToString() }, {"action", Action } }, "booking");
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                // Failures are only written to the console and turn into false, so a journal error
                // never stops the data operation.
                Console.WriteLine("An error occurred while updating booking journal .. " + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Triggers a event for an journal entry
        /// </summary>
        /// <param name="tag">Tag for the journal entry</param>
        /// <param name="previous">Previous state of the tag</param>
        /// <param name="action">Which db action has been taken</param>
        /// <returns>Returns true if a journal entry should be created otherwise false</returns>
        protected bool RaiseJournalInfoEventTag(Tag tag, Tag previous = null, string action = "")
        {
            try
            {
                if (String.IsNullOrEmpty(action))
                {
                    action = GetJournalAction();
                }

                if (!string.IsNullOrEmpty(action))
                {
                    IUnityContainer.Resolve<Main>().RaiseJournalInfoEvent(new Dictionary<string, string>()
                    {{ "id", tag.ID.ToString() }, { "name", tag.Name }, {"previous", previous != null ? previous.Name : string.Empty} , {"action", action } }, "tag");
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred while updating tag journal .. " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Gets the action wich has been requested by the db method
        /// </summary>
        /// <returns>Returns the name without any specific words like Delete Remove Update Insert</returns>
        internal protected string GetJournalAction() 
        {
            string action="";

            StackTrace st = new StackTrace();
            // Starting at frame 2 skips this method and its direct caller, the Raise method, so
            // the search begins at the method that triggered the journal entry.
            for (int i = 2; i <= new StackTrace().FrameCount - 1; i++)
            {
                var frame = st.GetFrame(i);
                // Compiler-generated lambda frames are skipped so that the enclosing named method
                // decides the action.
                if (frame.GetMethod() != null && !frame.GetMethod().Name.ToLower().Contains("_lambda$__"))
                {
                    if (frame.GetMethod().Module != null)
                    {
                        // The first frame whose module name contains "dataaccess", ignoring case,
                        // is taken as the action source. Frames from other assemblies are ignored.
                        if (frame.GetMethod().Module.Name.ToLower().Contains("dataaccess"))
                        { 
                            action = frame.GetMethod() != null ? frame.GetMethod().Name : "";
                            break;
                        }
                    }
                }                                
            }            
             
            // Delete and remove are checked first, so a name containing both "delete" and "update"
            // maps to "delete". For example, "DeleteAll" gives "delete" and "UpdateLine" gives
            // "update".
            if (action.ToLower().Contains("remove") || action.ToLower().Contains("delete"))
            {
                return "delete";
            }
            else if (action.ToLower().Contains("update"))
            {
                return "update";
            }
            else if (action.ToLower().Contains("insert"))
            {
                return "insert";
            }
            // Names that match no keyword are returned unchanged, and an empty result means no
            // journal entry is raised.
            return action;
        }

        /// <summary>
        /// Saves the tag relations in a tag relation collection
        /// </summary>
        /// <param name="AssociatedItemId">Id of the associated item</param>
        /// <param name="AssociatedItemType">Type of the associated item</param>
        /// <param name="Tags">Tags which should be related to the item</param>
        /// <returns>Returns true if the relations were saved</returns>
        internal protected bool SaveTagRelations(int AssociatedItemId, Model.TagRelation.EAssociatedItemType AssociatedItemType, List<Tag> Tags)
        {
            // A null or empty list removes every existing relation for the item instead of leaving
            // them in place.
            if (Tags != null && Tags.Count > 0)
            {
                if (!IUnityContainer.Resolve<Main>().Tags.SaveRelations(AssociatedItemId, AssociatedItemType, Tags))
                {
                    // Failure is signalled by throwing, so this method returns true only on
                    // success.
                    throw new Exception(String.Format("Could not save tags for associated item id = {0}", AssociatedItemId));
                }
            }
            else
            {
                if (!IUnityContainer.Resolve<Main>().TagRelation.Delete(AssociatedItemId, AssociatedItemType))
                {
                    throw new Exception(String.Format("Could not delete all tags for associated item id = {0}", AssociatedItemId));
                }
            }
            return true;
        }

        /// <summary>
        /// Updates the id value of the models of a collection with the id values of a inserted data table
        /// </summary>
        /// <typeparam name="T">Model base type</typeparam>
        /// <param name="DataTable">Data table with the row id values</param>
        /// <param name="HashValues">Hashtable with the guid and data rows</param>
        /// <param name="Models">list with the models</param>
        /// <returns>Returns the list with the updated models</returns>
        internal protected List<T> UpdateModelBaseId<T>(DataTable DataTable, Hashtable HashValues, List<T> Models) where T : ModelBase
        {
            try
            {
                foreach (DataRow Row in DataTable.Rows)
                {
                    Guid ModelGuid = new Guid();
                    ModelBase ThisModel = null;

                    // Try to find model by guid
                    foreach (var Item in HashValues)
                    {
                        if (Item != null && Item is DictionaryEntry)
                        {
                            var DictionaryEntry = (DictionaryEntry)Item;
                            // A row is matched by reference equality with the DataRow stored as
                            // the hashtable value. The key must be a Guid string, otherwise
                            // Guid.Parse throws.
                            if (Object.Equals(DictionaryEntry.Value, Row))
                            {
                                DictionaryEntry = (DictionaryEntry)Item;
                                ModelGuid = Guid.Parse(DictionaryEntry.Key.ToString());
                                break;
                            }
                        }
                    }
                    // With no hashtable match, ModelGuid stays Guid.Empty, so any model whose Guid
                    // is empty would match here.
                    ThisModel = Models.Find(lModel => lModel.Guid.Equals(ModelGuid));


                    if (ThisModel == null)
                    {
                        // As a fallback, rows are paired with models by position. This assumes the
                        // rows come back in the same order the models were supplied.
                        int RowIndex = DataTable.Rows.IndexOf(Row);
                        if (RowIndex <= Models.Count - 1)
                            ThisModel = Models[RowIndex];
                    }


                    if (ThisModel != null)
                    {
                        // A missing or non-numeric ID column sets the ID to 0.
                        ThisModel.ID = GetRowValueInt(DataTable, "ID", Row, 0);
                        ThisModel.IsChanged = false;
                    }
                }
                return Models;
            }
            catch (Exception ex)
            {
                // The original exception is kept as the inner exception.
                throw new Exception(String.Format("An error ourred while updating the id value of a model base object!{0}{1}", System.Environment.NewLine, ex.Message), ex);
            }
        }

        /// <summary>
        /// Gets a specific line from a language file
        /// </summary>
        /// <param name="section">Required information about the section where the parameter is located</param>
        /// <param name="name">Required information about the name of the parameter</param>
        /// <param name="defaultValue">Optional information about the value that is returned if the specified parameter can not be found</param>
        /// <returns>Returns the value of the specified parameter or the value in defaultValue</returns>

        internal protected string GetLanguageValue(string section, string name, string defaultValue = "")
        {
            return IUnityContainer.Resolve<ILngRepository>().GetValue(section, name, defaultValue);
        }

        /// <summary>
        /// Gets the value of a row cell
        /// </summary>
        /// <param name="Table">Data table which contiains all information</param>
        /// <param name="ColumnName">Name of the column which needed</param>
        /// <param name="Row">Data row whore the information is in</param>
        /// <returns>Returns the value of the row cell</returns>
        private object GetRowValue(DataTable Table, string ColumnName, DataRow Row)
        {
            // A missing column is treated the same as a DBNull value, so callers cannot
            // distinguish the two.
            if (!Table.Columns.Contains(ColumnName))
            {
                return null;
            }

            if (Row[ColumnName] is DBNull)
            {
                // Wenn es eine DbNull ist wird "null" zurückgegeben
                return null;
            }
            else
            {
                // Dann geben wir das Ergebnis des Spaltennamens zurück
                return Row[ColumnName];
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
            }
            disposedValue = true;
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
        #region Static method
        /// <summary>
        /// Create a date value for SQLite
        /// </summary>
        /// <param name="Value">Value wich should convertet</param>
        /// <returns>Returns a date string for the SQLite select statment</returns>
        public static string GetDateForSql(DateTime Value)
        {
            // Only the date is written, so the time of day is lost. Example: 2020-03-05 14:30
            // becomes "2020-03-05".
            return Value.ToString("yyyy-MM-dd");
        }
        #endregion
    }
}
