/*
 * Exposes the table-level operations of ITable as thin forwards to the Controller.Table classes.
 * Common creates tables and runs the existence checks, Read loads data into a DataSet, and Edit
 * handles row inserts, updates and deletes and column changes. Every method builds a new
 * controller and rethrows whatever that controller throws. Controller.Table.Common keeps its
 * connection in instance properties, so a fresh instance per call keeps calls from sharing one,
 * and it adds the failing method's name to its error messages.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace Finanzmanager.Database
{
    public class Table : Contracts.Database.ITable, IDisposable
    {

        /// <summary>
        /// Returns true or throws, because Common.CreateTable never returns false. It also inserts
        /// Table.DefaultContent once the table is created.
        /// </summary>
        public bool CreateTable(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Common lCommon = new Controller.Table.Common();   
                return lCommon.CreateTable(ConnectionString, Table);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        /// <summary>
        /// Table names are matched without regard to case.
        /// </summary>
        public bool TableExists(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Common lCommon = new Controller.Table.Common();   
                return lCommon.TableExists(ConnectionString, Table);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        /// <summary>
        /// True when at least one of the listed columns exists in the table, not only when all of
        /// them do. An empty column list gives false.
        /// </summary>
        public bool ColumnExists(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Common lCommon = new Controller.Table.Common();
                return lCommon.ColumnExists(ConnectionString, Table);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reads by table descriptor, while the overload below passes a caller-written query to
        /// Read.ReadTable instead.
        /// </summary>
        public DataSet ReadTable(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Read lRead = new Controller.Table.Read();
                return lRead.ReadTable(ConnectionString, Table);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public DataSet ReadTable(string ConnectionString, string Query)
        {
            try
            {
                Controller.Table.Read lRead = new Controller.Table.Read();
                return lRead.ReadTable(ConnectionString, Query);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public bool DeleteTable(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.DeleteTable(ConnectionString, Table);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Values carries the rows as a DataTable. CreateTable uses this same Edit.InsertLine path
        /// to write default content.
        /// </summary>
        public bool InsertLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, DataTable Values)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.InsertLine(ConnectionString, Table, Values);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// CreatedID is passed by ref, so any value the controller writes to it is visible to the
        /// caller after the return.
        /// </summary>
        public bool InsertLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, DataTable Values, ref int CreatedID)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.InsertLine(ConnectionString, Table, Values, ref CreatedID);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Each UpdateValue in Values is passed as is to Edit.UpdateLine together with the table
        /// descriptor.
        /// </summary>
        public bool UpdateLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, List<Contracts.Publictypes.Database.UpdateValue> Values)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.UpdateLine(ConnectionString, Table, Values);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Where is passed to Edit.DeleteLine as a string, without changes.
        /// </summary>
        public bool DeleteLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, string Where)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.DeleteLine(ConnectionString, Table, Where);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public bool DeleteColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.DeleteColumn(ConnectionString, Table);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Wraps the single column in a one-element list and calls the same Edit method as the list
        /// overload, so both overloads behave alike.
        /// </summary>
        public bool ChangeColumnType(string ConnectionString, Contracts.Publictypes.Database.Table Table, Contracts.Publictypes.TableColumn Column)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.ChangeColumnType(ConnectionString, Table, new List<Contracts.Publictypes.TableColumn>() { Column });
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public bool ChangeColumnType(string ConnectionString, Contracts.Publictypes.Database.Table Table, List<Contracts.Publictypes.TableColumn> Columns)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.ChangeColumnType(ConnectionString, Table, Columns);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Both names are passed on unchanged, and the column lookup happens in Edit.RenameColumn.
        /// </summary>
        public bool RenameColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table, string OldColumnname, string NewColumnname)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.RenameColumn(ConnectionString, Table, OldColumnname, NewColumnname);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The columns to add can only come from Table, since that is the only argument besides the
        /// connection string.
        /// </summary>
        public bool AddColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                Controller.Table.Edit lEdit = new Controller.Table.Edit();
                return lEdit.AddColumn(ConnectionString, Table);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #region IDisposable Support
        private bool disposedValue = false;        // Dient zur Erkennung redundanter Aufrufe.

        /// <summary>
        /// Only sets disposedValue, and no other member of this class reads it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
            }
            disposedValue = true;
        }

        /// <summary>
        /// Calls Dispose(true) and then suppresses finalization. No method checks the flag, so the
        /// instance can still be called afterwards.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
