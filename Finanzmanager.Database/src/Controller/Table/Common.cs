/*
 * Creates tables, seeds them with default rows, and checks whether tables and columns exist in a
 * SQLite database. Each method opens its own connection from the connection string and keeps it in
 * the inherited properties. It calls HangUp in finally, so the connection is closed on success and
 * on failure. Any error is rethrown wrapped in an exception whose message ends with the method
 * name, and the original error becomes the inner exception.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Data.SQLite;

namespace Finanzmanager.Database.Controller.Table
{
    public class Common : ControllerBase
    {
        /// <summary>
        /// Returns true on success; every failure surfaces as an exception, never as false.
        /// </summary>
        public bool CreateTable(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();        
            
            try
            {
                string lCommand;
                lCommand = "CREATE TABLE " + Table.Name + "(";
                
                List<string> lSQL = new List<string>();

                // An empty column list throws before the connection is opened; the finally block
                // still disposes the connection.
                if (Table.Columns.Count <= 0)
                {
                    throw new Exception("No Columns set!");
                }

                foreach (Contracts.Publictypes.TableColumn tc in Table.Columns)
                {
                    lSQL.Add(tc.Name + " " + tc.Typ);
                }

                // The key column comes first and ends with its own comma, so the loop below adds
                // no comma before its first entry. Example: key ID with columns "Name TEXT" and
                // "Amount REAL" gives CREATE TABLE Accounts(ID INTEGER PRIMARY KEY
                // AUTOINCREMENT,Name TEXT,Amount REAL).
                if (Table.CreatePrimaryKey)
                {
                    lCommand = lCommand + Table.PrimaryKey + " INTEGER PRIMARY KEY AUTOINCREMENT,";
                }

                foreach (var item in lSQL)
                {
                    lCommand = lCommand + (lSQL.IndexOf(item) == 0 ? "" : ",") + item;
                }
                
                lCommand = lCommand + ")";

                SqlConnection.Open();
                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.Connection = SqlConnection;
                SqlCommand.CommandText = lCommand;
                SqlCommand.ExecuteNonQuery();

                // Builds one DataTable from all default rows. A column gets its type from its
                // first occurrence through Converter.FromStringToSystemType, and later rows reuse
                // that column.
                DataTable lDataTable = new DataTable();
                foreach (var row in Table.DefaultContent)
                {
                    DataRow lDataRow = lDataTable.NewRow();

                    foreach (var content in row.RowContent)
                    {
                        DataColumn lColumn = new DataColumn()
                        {
                            ColumnName = content.ColumnName,
                            DataType = Converter.FromStringToSystemType(Convert.ToString(content.Typ))
                        };

                        if (!lDataTable.Columns.Contains(lColumn.ColumnName))
                        {
                            lDataTable.Columns.Add(lColumn);
                        }
                        else
                        {
                            lColumn = lDataTable.Columns[lColumn.ColumnName];
                        }

                        lDataRow[lColumn] = content.Value;
                    }

                    lDataTable.Rows.Add(lDataRow);
                }

                // Rows go to Edit.InsertLine with the same connection string only when there is at
                // least one row and at least one column.
                if (lDataTable.Columns.Count > 0 & lDataTable.Rows.Count > 0)
                {
                    Edit lEdit = new Edit();
                    lEdit.InsertLine(ConnectionString, Table, lDataTable);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + Environment.NewLine + "Function: [CreateTable]", ex);
            }
            finally
            {
                HangUp();
            }
        }

        public bool TableExists(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            try
            {                
                SqlConnection.Open();

                // Compares TABLE_NAME from the schema with Table.Name case-insensitively, so
                // Accounts matches accounts.
                foreach (DataRow lRow in SqlConnection.GetSchema("Tables").Rows)
                {
                    if (lRow["TABLE_NAME"].ToString().ToLower() == Table.Name.ToLower())
                    {
                        return true;
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + Environment.NewLine + "Function: [TableExists]", ex);
            }
            finally
            {
                HangUp();
            }
        }

        public bool ColumnExists(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();

            try
            {
                SqlConnection.Open();

                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.Connection = SqlConnection;
                SqlCommand.CommandTimeout = 2;
                SqlCommand.CommandText = "SELECT * FROM " + Table.Name;
                // SchemaOnly returns column metadata without reading rows, and column 0 of the
                // schema table holds the column name.
                SqlDataReader = SqlCommand.ExecuteReader(CommandBehavior.SchemaOnly);
                DataTable lSchema = SqlDataReader.GetSchemaTable();

                // Returns true as soon as any one of Table.Columns exists, not only when all of
                // them do. An empty column list gives false, and a missing table raises an error
                // from the SELECT.
                foreach (var item in Table.Columns)
                {
                    for (int i = 0; i <= lSchema.Rows.Count - 1; i++)
                    {
                        if (lSchema.Rows[i][0].ToString().ToLower() == item.Name.ToLower())
                        {
                            return true;
                        }
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message + Environment.NewLine + "Function: [ColumnExists]", ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Always throws NotImplementedException.
        /// </summary>
        public string GetColumnType(string ConnectionString, Contracts.Publictypes.Database.Table Table, string ColumnName)
        {
            throw new NotImplementedException("Bei der Umstellung auf Sqlite wurde diese Methode nicht umgestellt, da das Anwendungsgebiet fehlte!");
        }
    }
}
