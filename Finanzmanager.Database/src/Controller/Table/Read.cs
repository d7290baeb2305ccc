/*
 * Loads query results into in-memory DataSets through a SQLiteDataAdapter, either a whole table by
 * name or arbitrary query text. Each overload opens a fresh connection in the inherited field,
 * fills the DataSet and calls HangUp in finally. The DataSet keeps its rows in memory, so it stays
 * usable after that.
 */
using System.Data;
using System.Data.SQLite;
using System;
using Finanzmanager.Contracts.Publictypes.Database;

namespace Finanzmanager.Database.Controller.Table
{
    public class Read : ControllerBase
    {
        /// <summary>
        /// Selects every row of Table.Name into a DataTable named after that table, so callers can
        /// look the result up by the same name.
        /// </summary>
        public DataSet ReadTable(string ConnectionString, Finanzmanager.Contracts.Publictypes.Database.Table Table)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            try
            {
                if (SqlConnection.State != ConnectionState.Open)
                    SqlConnection.Open();

                string Query = "Select * From " + Table.Name;

                SqlCommand = new SQLiteCommand()
                {
                    CommandText = Query,
                    CommandType = CommandType.Text,
                    Connection = SqlConnection
                };

                SqlDataAdapter = new SQLiteDataAdapter(SqlCommand);

                var ds = new DataSet();
                // The second argument names the DataTable that Fill creates or fills inside ds.
                SqlDataAdapter.Fill(ds, Convert.ToString(Table.Name));

                return ds;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + Environment.NewLine + "Function: [ReadTable]", ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Runs Query exactly as given. Because Fill receives no table name, the first result set
        /// is stored under the adapter's default name "Table".
        /// </summary>
        public DataSet ReadTable(string ConnectionString, string Query)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            try
            {
                if (SqlConnection.State != ConnectionState.Open)
                    SqlConnection.Open();

                SqlCommand = new SQLiteCommand()
                {
                    CommandText = Query,
                    CommandType = CommandType.Text,
                    Connection = SqlConnection
                };

                SqlDataAdapter = new SQLiteDataAdapter(SqlCommand);

                DataSet ds = new DataSet();
                SqlDataAdapter.Fill(ds);

                return ds;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + Environment.NewLine + "Function: [ReadTable]", ex);
            }
            finally
            {
                HangUp();
            }
        }
    }
}
