/*
 * Writes to SQLite tables through a shared connection and command inherited from ControllerBase:
 * it drops tables, inserts, updates and deletes rows, and adds, retypes, renames or drops columns.
 * Each public method builds a new SQLiteConnection and SQLiteCommand in those shared fields, runs
 * its SQL, and calls HangUp in a finally block. Every public method either returns true or throws
 * an exception whose message ends with a "Function: [name]" label, so a failure in a nested call
 * carries several labels. Retyping and dropping columns both go through ModifyColumns, which
 * rebuilds the table under a temporary name, copies and checks the data, then drops the copy.
 * RenameColumn chains AddColumn, an UPDATE and DeleteColumn.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using Finanzmanager.Contracts.Publictypes.Database;

namespace Finanzmanager.Database.Controller.Table
{
    /// <summary>
    /// All methods here assign SqlConnection, SqlCommand and, in ModifyColumns, SqlDataAdapter and
    /// SqlDataReader, which are fields shared across the instance, so a method that calls another
    /// public method of this class has those fields replaced under it.
    /// </summary>
    public class Edit : ControllerBase
    {
        /// <summary>
        ///     Remove a existing table.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <returns>[Bool]</returns>
        public bool DeleteTable(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            // A fresh connection is built on every call from the given connection string;
            // ParseViaFramework's result is passed as the second constructor argument.
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            try
            {
                SqlConnection.Open();
                SqlCommand.CommandType = CommandType.Text;
                // The table name is joined straight into the statement text, so it must already be
                // a valid SQLite identifier; it is not quoted here.
                SqlCommand.CommandText = "DROP TABLE " + Table.Name;
                SqlCommand.Connection = SqlConnection;
                // CommandTimeout is in seconds, so a drop that waits longer than about two
                // seconds, for example on a locked database, fails and is rethrown below.
                SqlCommand.CommandTimeout = 2;
                SqlCommand.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                // The original exception is kept as InnerException; the message gets a newline and
                // the method label appended, e.g. "no such table: X" becomes "no such table:
                // X\nFunction: [DeleteTable]".
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [DeleteTable]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Adds data to a existing table.
        ///     The table must contain the "ID" column as primary key with AI flag.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <param name="Values">
        ///     [Object, DataTable, Columns must contain: "ColumnName" as Text
        ///     Row to insert contains values of the specific column]
        /// </param>
        /// <returns>[Bool]</returns>
        public bool InsertLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, DataTable Values)
        {
            // The command is bound to the connection at creation; the connection is opened inside
            // the try so an open failure is also wrapped with the method label.
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand {CommandType = CommandType.Text, Connection = SqlConnection};
            string Columns = string.Empty;
            string DataRows = string.Empty;
            try
            {
                SqlConnection.Open();
                // An empty column set or an empty row set is rejected before any SQL is built, so
                // a DataTable with columns but no rows still throws rather than returning true.
                if (Values.Columns.Count <= 0)
                {
                    throw new Exception("No Columns set!");
                }
                if (Values.Rows.Count <= 0)
                {
                    throw new Exception("No Rows set!");
                }

                // Builds the bracketed column list and the matching parameter placeholders from
                // the DataTable's column names. For columns Name and Amount this yields
                // "[Name],[Amount]" and "@Name,@Amount".
                foreach (DataColumn Column in Values.Columns)
                {
                    Columns = Columns + "[" + Column.ColumnName + "]";
                    DataRows = DataRows + "@" + Column.ColumnName;

                    // A comma follows every column except the last: with three columns, indices 0
                    // and 1 get one and index 2 does not.
                    if (Values.Columns.IndexOf(Column) < Values.Columns.Count - 1)
                    {
                        Columns += ",";
                    }
                    if (Values.Columns.IndexOf(Column) < Values.Columns.Count - 1)
                    {
                        DataRows += ",";
                    }
                }

                // The statement text is built once and reused for every row; only the parameter
                // values change per row.
                SqlCommand.CommandText = "INSERT INTO " + Table.Name + " (" + Columns + ") Values (" + DataRows + ")";
                // Each row is inserted by its own ExecuteNonQuery; there is no surrounding
                // transaction here, so rows before a failing row stay inserted.
                foreach (DataRow Row in Values.Rows)
                {
                    // Parameters from the previous row are cleared so that each execution binds
                    // exactly the current row's values.
                    SqlCommand.Parameters.Clear();
                    foreach (DataColumn Column in Values.Columns)
                    {
                        // Each parameter's DbType is derived from the DataTable column's .NET type
                        // via Converter.FromSystemTypeToDbType, and its value is the row's cell
                        // for that column.
                        SqlCommand.Parameters.Add(Column.ColumnName, Converter.FromSystemTypeToDbType(Column.DataType))
                            .Value = Row[Column];
                    }
                    SqlCommand.ExecuteNonQuery();

                    // The caller's DataTable gains an int "ID" column on the first inserted row if
                    // it lacks one, so the same DataTable comes back holding the generated keys.
                    if (!Values.Columns.Contains("ID"))
                    {
                        Values.Columns.Add("ID", typeof(int));
                    }
                    // LastInsertRowId is the rowid of the row just inserted on this connection; it
                    // is a long and is cast to int to fit the ID column.
                    Row["ID"] = (int)SqlConnection.LastInsertRowId;
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [InsertLine]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Adds data to a existing table. [With Return of ID]
        ///     The table must contain the "ID" column as primary key with AI flag.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <param name="Values">
        ///     [Object, DataTable, Columns must contain: "ColumnName" as Text
        ///     Row to insert contains values of the specific column]
        /// </param>
        /// <param name="CreatedID">[Reference to the ID]</param>
        /// <returns>[Bool]</returns>
        public bool InsertLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, DataTable Values,
            ref int CreatedID)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand {CommandType = CommandType.Text, Connection = SqlConnection};
            string Columns = string.Empty;
            string DataRows = string.Empty;
            try
            {
                SqlConnection.Open();
                if (Values.Columns.Count <= 0)
                {
                    throw new Exception("No Columns set!");
                }
                if (Values.Rows.Count <= 0)
                {
                    throw new Exception("No Rows set!");
                }

                foreach (DataColumn Column in Values.Columns)
                {
                    Columns = Columns + "[" + Column.ColumnName + "]";
                    DataRows = DataRows + "@" + Column.ColumnName;

                    if (Values.Columns.IndexOf(Column) < Values.Columns.Count - 1)
                    {
                        Columns += ",";
                    }
                    if (Values.Columns.IndexOf(Column) < Values.Columns.Count - 1)
                    {
                        DataRows += ",";
                    }
                }

                // Same statement as the overload without CreatedID, built from the same column and
                // placeholder lists.
                SqlCommand.CommandText = "INSERT INTO " + Table.Name + "(" + Columns + ") Values (" + DataRows + ")";
                foreach (DataRow Row in Values.Rows)
                {
                    SqlCommand.Parameters.Clear();
                    foreach (DataColumn Column in Values.Columns)
                    {
                        SqlCommand.Parameters.Add(Column.ColumnName, Converter.FromSystemTypeToDbType(Column.DataType))
                            .Value = Row[Column];
                    }
                    SqlCommand.ExecuteNonQuery();

                    if (!Values.Columns.Contains("ID"))
                    {
                        Values.Columns.Add("ID", typeof(int));
                    }
                    Row["ID"] = (int)SqlConnection.LastInsertRowId;
                }

                // After the loop this is the rowid of the last row inserted, so with three rows
                // CreatedID receives only the third row's ID; the others are in Values' "ID"
                // column.
                CreatedID = (int)SqlConnection.LastInsertRowId;
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [InsertLine]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Adds a additional column to a existing table
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name and he columns to change]</param>
        /// <returns>[Bool]</returns>
        public bool AddColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            // The connection is opened lazily per column below rather than once up front.
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            try
            {
                // Each requested column is handled on its own, so columns that already exist are
                // skipped while the rest are still added.
                foreach (var Column in Table.Columns)
                {
                    var Columns = new List<Contracts.Publictypes.TableColumn> {Column};
                    // The existence check receives a one-column Table copy carrying only this
                    // column, so each column is tested separately against the database.
                    if (
                        !new Common().ColumnExists(ConnectionString,
                            new Contracts.Publictypes.Database.Table {Name = Table.Name, Columns = Columns}))
                    {
                        SqlCommand.CommandType = CommandType.Text;
                        // Column name and type text are joined into the statement as given, e.g.
                        // Name "Note" and Typ "TEXT" give "ALTER TABLE T ADD COLUMN Note TEXT".
                        SqlCommand.CommandText = "ALTER TABLE " + Table.Name + " ADD COLUMN " + Column.Name + " " +
                                                 Column.Typ;
                        SqlCommand.Connection = SqlConnection;
                        SqlCommand.CommandTimeout = 2;
                        // Opened only when needed and closed again after each ALTER, so the
                        // connection does not stay open while the next ColumnExists call runs.
                        if (SqlConnection.State != ConnectionState.Open)
                        {
                            SqlConnection.Open();
                        }
                        SqlCommand.ExecuteNonQuery();
                        if (SqlConnection.State == ConnectionState.Open)
                        {
                            SqlConnection.Close();
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // Unlike the other methods, the message here also includes the last SQL text set
                // on the command, which shows the ALTER that failed.
                var Output =
                    new Exception(string.Format("{0}{1}{2}{3}{4}", ex.Message, Environment.NewLine, "Function: [AddColumn]",
                        Environment.NewLine, SqlCommand.CommandText), ex);
                throw Output;
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Changes the column type of a existing table.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <returns>[Bool]</returns>
        public bool ChangeColumnType(string ConnectionString, Contracts.Publictypes.Database.Table Table,
            List<Contracts.Publictypes.TableColumn> Columns)
        {
            try
            {
                // All work, including the existence check and data verification, happens in
                // ModifyColumns with DropColumns left false; this only adds its own label to any
                // error.
                return ModifyColumns(ConnectionString, Table, Columns);
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [ChangeColumnType]"),
                    ex);
            }
        }

        /// <summary>
        ///     Deletes a existing column from a existing table.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <returns>[Bool]</returns>
        public bool DeleteColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table)
        {
            try
            {
                // Passes the Table's own column list as the columns to drop, with DropColumns set
                // to true.
                return ModifyColumns(ConnectionString, Table, Table.Columns, true);
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [DeleteColumn]"),
                    ex);
            }
        }

        /// <summary>
        ///     Renames a existing column to a new column. (The new data type equals to the first column)
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <param name="OldColumnname">[String, The name of the column to rename]</param>
        /// <param name="NewColumnname">[String, The new column name]</param>
        /// <returns>[Bool]</returns>
        public bool RenameColumn(string ConnectionString, Contracts.Publictypes.Database.Table Table,
            string OldColumnname, string NewColumnname)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            // The caller's Table.Columns is replaced by a new empty list, so whatever columns the
            // caller put there are discarded and the list is refilled below.
            Table.Columns = new List<Contracts.Publictypes.TableColumn>();
            try
            {
                // One-column lists holding only the old name and only the new name, used for the
                // separate existence checks.
                var Old = new List<Contracts.Publictypes.TableColumn>
                {new Contracts.Publictypes.TableColumn {Name = OldColumnname}};
                var New = new List<Contracts.Publictypes.TableColumn>
                {new Contracts.Publictypes.TableColumn {Name = NewColumnname}};

                // If a column with the new name already exists the rename counts as done and
                // nothing changes, even if the old column is still present.
                if (new Common().ColumnExists(ConnectionString,
                    new Contracts.Publictypes.Database.Table {Name = Table.Name, Columns = New}))
                {
                    return true;
                }
                // The old column must exist; otherwise control falls through to the "Column to
                // update not exists" exception below.
                if (new Common().ColumnExists(ConnectionString,
                    new Contracts.Publictypes.Database.Table {Name = Table.Name, Columns = Old}))
                {
                    // The new column takes the old column's declared type, read through
                    // Common().GetColumnType; an empty result stops the rename before any change
                    // is made.
                    var ColumnType = new Common().GetColumnType(ConnectionString, Table, OldColumnname);
                    if (string.IsNullOrEmpty(ColumnType))
                    {
                        throw new Exception("Couldn't read ColumnType from '" + OldColumnname + "'!");
                    }

                    Table.Columns.Add(new Contracts.Publictypes.TableColumn {Name = NewColumnname, Typ = ColumnType});
                    // AddColumn assigns new objects to the shared SqlConnection and SqlCommand
                    // fields, so the lines below work on those rather than the ones created at the
                    // top of this method.
                    AddColumn(ConnectionString, Table);
                    SqlConnection.Open();
                    SqlCommand.Connection = SqlConnection;
                    SqlCommand.CommandType = CommandType.Text;
                    // Copies every row's old value into the new column in place, e.g. "Update T
                    // SET Amount2=Amount".
                    SqlCommand.CommandText = "Update " + Table.Name + " SET " + NewColumnname + "=" + OldColumnname;
                    SqlCommand.ExecuteNonQuery();

                    // Table.Columns now holds only the new column, so this confirms the new column
                    // exists before the old one is removed.
                    if (new Common().ColumnExists(ConnectionString, Table))
                    {
                        Table.Columns.Clear();
                        Table.Columns.Add(new Contracts.Publictypes.TableColumn {Name = OldColumnname});
                        // Table.Columns is reduced to the old column so DeleteColumn drops it by
                        // rebuilding the table; its result becomes the rename's result.
                        return DeleteColumn(ConnectionString, Table);
                    }

                    throw new Exception("New Column couldn't be created!");
                }
                throw new Exception(string.Format("Column to update not exists!{0}{1}{2}{3}{4}", Environment.NewLine,
                    "Table: ", Table.Name, " Column: ", OldColumnname));
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [RenameColumn]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Updates one line of a existing table.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <param name="Values">
        ///     [List, UpdateValue entries to update
        ///     Content must contain the column names with their new values
        ///     Where contains the query to select the datasets to update]
        /// </param>
        /// <returns>[bool]</returns>
        public bool UpdateLine(string ConnectionString, Contracts.Publictypes.Database.Table Table,
            List<UpdateValue> Values)
        {
            // Nothing is checked on Table here; an empty name fails when SQLite parses the
            // statement.
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();

            try
            {
                SqlConnection.Open();
                SqlCommand.Connection = SqlConnection;


                // An empty list is rejected before any statement runs.
                if (Values.Count <= 0)
                {
                    throw new Exception("No Values set!");
                }

                // Each UpdateValue becomes its own UPDATE statement with its own SET list and
                // WHERE clause, run one after another without a transaction.
                foreach (var iValue in Values)
                {
                    var Query = "UPDATE " + Table.Name + " SET ";

                    // Clearing the parameters keeps values from the previous UpdateValue from
                    // being bound to this statement.
                    SqlCommand.Parameters.Clear();
                    foreach (var lContent in iValue.Content)
                    {
                        // Each column is set from a parameter of the same name, e.g. columns
                        // Amount and Note give "UPDATE T SET Amount=@Amount,Note=@Note".
                        Query = Query + lContent.Column + "=@" + lContent.Column;

                        // AddWithValue infers the parameter type from the value; null values are
                        // added as they are and skip the type fix below.
                        SQLiteParameter Parameter = SqlCommand.Parameters.AddWithValue("@" + lContent.Column, lContent.NewValue);
                        if (lContent.NewValue != null)
                        {
                            // Only decimal values get an explicit DbType from Converter; other
                            // value types keep the type AddWithValue chose.
                            if (lContent.NewValue is decimal)
                            {
                                Parameter.DbType = (DbType)Converter.FromSystemTypeToDbType(lContent.NewValue.GetType());
                            }
                        }


                        // A comma follows every content entry except the last, found by its
                        // position in the Content list.
                        if (iValue.Content.IndexOf(lContent) < iValue.Content.Count - 1)
                        {
                            Query += ",";
                        }
                    }

                    var WhereCommand = string.Empty;
                    // A blank or whitespace-only Where adds no WHERE clause, so the UPDATE then
                    // applies to every row of the table.
                    if (!string.IsNullOrEmpty(iValue.Where.Trim()))
                    {
                        // A leading "Where" (exact case, five characters) is cut off and written
                        // back into the caller's UpdateValue, so the object is changed after the
                        // call.
                        if (iValue.Where.StartsWith("Where"))
                        {
                            iValue.Where = iValue.Where.Substring(5);
                        }

                        // Ensures exactly one keyword and a separating space: "Where ID=3" becomes
                        // " ID=3" and then " Where ID=3", and "ID=3" also becomes " Where ID=3".
                        if (!iValue.Where.StartsWith(" "))
                            WhereCommand = " Where " + iValue.Where;
                        else
                            WhereCommand = " Where" + iValue.Where;
                    }

                    // The final text is the SET part followed by the optional WHERE part; the
                    // Where text itself is joined in verbatim, not parameterized.
                    SqlCommand.CommandText = Query + Convert.ToString(WhereCommand);
                    SqlCommand.ExecuteNonQuery();
                }


                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [UpdateLine]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Delete a line from a existing table
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name]</param>
        /// <param name="Where">[String, contains the query to select the dataset to delete]</param>
        /// <returns>[Bool]</returns>
        public bool DeleteLine(string ConnectionString, Contracts.Publictypes.Database.Table Table, string Where)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();

            try
            {
                SqlConnection.Open();
                SqlCommand.Connection = SqlConnection;

                #region Prechecks

                // Unlike UpdateLine, an empty table name is caught here before any SQL is built.
                if (string.IsNullOrEmpty(Convert.ToString(Table.Name)))
                {
                    throw new Exception("No Tablename set!");
                }

                var WhereCommand = string.Empty;
                // Same normalisation as in UpdateLine; a blank Where leaves WhereCommand empty,
                // and the statement then deletes every row in the table.
                if (!string.IsNullOrEmpty(Where.Trim()))
                {
                    if (Where.StartsWith("Where"))
                    {
                        Where = Where.Substring(5);
                    }

                    if (!Where.StartsWith(" "))
                        WhereCommand = " Where " + Where;
                    else
                        WhereCommand = " Where" + Where;
                }

                #endregion

                // For Table "T" and Where "ID=3" this produces "DELETE FROM T Where ID=3".
                var Query = "DELETE FROM " + Table.Name + WhereCommand;
                SqlCommand.CommandText = Query;
                SqlCommand.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [DeleteLine]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        ///     Modifies the columns of a existing table.
        /// </summary>
        /// <param name="ConnectionString">[String, ConnectionString to the database]</param>
        /// <param name="Table">[Table, Table instance that contains the table name and the columns to change]</param>
        /// <param name="DropColumns">[Bool, Changes the behaviour of the function.]</param>
        /// <returns>[Bool]</returns>
        private bool ModifyColumns(string ConnectionString, Contracts.Publictypes.Database.Table Table,
            List<Contracts.Publictypes.TableColumn> Columns, bool DropColumns = false)
        {
            // SQLite cannot retype or drop a column in place, so this rebuilds the table: it
            // renames it to a temporary name, recreates it from an edited CREATE statement, copies
            // the rows back, verifies them and drops the temporary table.
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            SqlDataAdapter = new SQLiteDataAdapter();

            // A fixed temporary name, so only one rebuild can use it at a time, and a leftover
            // table with this name is dropped before the next rebuild.
            const string TempTableName = "fm_sqlite_rename_column_old_table";
            try
            {
                var FinalQuery = string.Empty;

                // A null or empty column list is rejected before the database is touched.
                if (Columns == null || Columns.Count <= 0)
                {
                    throw new NullReferenceException("No columns to change");
                }

                // The whole Columns list is passed to Common().ColumnExists; the rebuild only
                // starts when that check succeeds, otherwise the "does not exist" exception at the
                // end is thrown.
                if (new Common().ColumnExists(ConnectionString,
                    new Contracts.Publictypes.Database.Table {Name = Table.Name, Columns = Columns}))
                {
                    if (SqlConnection.State != ConnectionState.Open)
                    {
                        SqlConnection.Open();
                    }

                    #region Create Table

                    SqlCommand.CommandType = CommandType.Text;
                    SqlCommand.Connection = SqlConnection;
                    SqlCommand.CommandTimeout = 2;


                    // Reads the stored CREATE statement for the table from both the main and the
                    // temp schema; rows for indexes on the same table can also be returned.
                    SqlCommand.CommandText =
                        "SELECT type,name,sql,tbl_name FROM sqlite_master Where tbl_name = @TableName UNION SELECT type,name,sql,tbl_name FROM sqlite_temp_master Where tbl_name = @TableName";
                    SqlCommand.Parameters.AddWithValue("@TableName", Table.Name);
                    SqlDataReader = SqlCommand.ExecuteReader();
                    // The loop stops at the first row whose sql is neither NULL nor empty,
                    // skipping rows such as automatic indexes that have no stored SQL.
                    while (SqlDataReader.Read() && string.IsNullOrEmpty(FinalQuery))
                    {
                        FinalQuery = SqlDataReader["sql"] != null && !(SqlDataReader["sql"] is DBNull)
                            ? SqlDataReader["sql"].ToString()
                            : "";
                    }
                    // The reader must be closed before the same command runs further statements,
                    // and the @TableName parameter is cleared so it is not bound to the later SQL.
                    SqlDataReader.Close();
                    SqlCommand.Parameters.Clear();
                    if (string.IsNullOrEmpty(FinalQuery))
                    {
                        throw new Exception("Couldn't read create query from scheme!");
                    }

                    // If a previous rebuild stopped after renaming, the original rows remain in
                    // this temporary table; that table is dropped here before the rename below.
                    if (new Common().TableExists(ConnectionString,
                        new Contracts.Publictypes.Database.Table {Name = TempTableName}))
                    {
                        SqlCommand.CommandText = "Drop Table " + TempTableName;
                        SqlCommand.ExecuteNonQuery();

                        if (new Common().TableExists(ConnectionString,
                            new Contracts.Publictypes.Database.Table {Name = TempTableName}))
                        {
                            throw new Exception("Couldn't drop old temporary table!");
                        }
                    }

                    // Backticks quote both names, so the rename works for table names that need
                    // quoting.
                    SqlCommand.CommandText = "ALTER TABLE `" + Table.Name + "` RENAME TO `" + TempTableName + "`";
                    SqlCommand.ExecuteNonQuery();
                    if (!new Common().TableExists(ConnectionString,
                        new Contracts.Publictypes.Database.Table {Name = TempTableName}))
                    {
                        throw new Exception("Couldn't rename database table to temporary name!");
                    }

                    // After the rename the original name must be free, or the recreated table
                    // could not take it.
                    if (new Common().TableExists(ConnectionString,
                        new Contracts.Publictypes.Database.Table {Name = Table.Name}))
                    {
                        throw new Exception("New table already exists!");
                    }

                    #region Work

                    var StartIndex = 0;
                    var EndIndex = 0;

                    // The column definitions lie between the first "(" and the last ")" of the
                    // CREATE statement. For "CREATE TABLE t (a INT)" StartIndex is 15 and EndIndex
                    // is 21.
                    StartIndex = FinalQuery.IndexOf("(");
                    EndIndex = FinalQuery.LastIndexOf(")");

                    // With no parentheses both indexes are -1: -1+2 >= -1 and -1-(-1)-1 = -1 < 1,
                    // so this throws. For "(a INT)" at 15 and 21 both tests are false and parsing
                    // continues.
                    if ((StartIndex + 2 >= EndIndex) && (EndIndex - StartIndex - 1 < 1))
                    {
                        throw new Exception("Couldn't find columns settings in create query!");
                    }

                    // Takes the text strictly inside the parentheses; in the example above that is
                    // the five characters "a INT".
                    var DBColumns = FinalQuery.Substring(StartIndex + 1, EndIndex - StartIndex - 1);

                    var ColumnsToDelete = new List<string>();

                    #region DB Columns

                    // Definitions are split on every comma, and each piece keeps its leading
                    // space, e.g. "ID INTEGER, Name TEXT" gives "ID INTEGER" and " Name TEXT".
                    foreach (string iColumn in DBColumns.Split(','))
                    {
                        // The column name is the first space-separated word of the trimmed
                        // definition, e.g. "Name" from " Name TEXT".
                        var ColumnName = Convert.ToString(iColumn.Trim().Split(' ')[0]);
                        if (!string.IsNullOrEmpty(ColumnName))
                        {
                            // Requested columns are matched to schema columns by name, ignoring
                            // case under the current culture.
                            var iTableColumn =
                                Columns.Find(
                                    delegate(Contracts.Publictypes.TableColumn lColumn)
                                    {
                                        return
                                            lColumn.Name.Equals(ColumnName,
                                                StringComparison.CurrentCultureIgnoreCase);
                                    });

                            if (iTableColumn != null)
                            {
                                // In drop mode the matched definition is cut out of the CREATE
                                // text together with one neighbouring comma.
                                if (DropColumns)
                                {
                                    // For any piece after the first the preceding comma is
                                    // removed: dropping Name from "ID INTEGER, Name TEXT, Note
                                    // TEXT" removes ", Name TEXT". The first piece is removed with
                                    // its following comma instead.
                                    if (DBColumns.Split(',').ToList().IndexOf(iColumn) > 0)
                                    {
                                        FinalQuery = FinalQuery.Replace("," + iColumn, "");
                                    }
                                    else
                                    {
                                        FinalQuery = FinalQuery.Replace(iColumn + ",", "");
                                    }
                                }
                                else
                                {
                                    // In retype mode the whole definition text is replaced by the
                                    // requested name and type, e.g. " Name TEXT" becomes "Name
                                    // REAL", and any constraints written after the type in that
                                    // definition are dropped with it.
                                    FinalQuery = FinalQuery.Replace(iColumn, iTableColumn.Name + " " + iTableColumn.Typ);
                                }
                            }

                            // In drop mode every column not being dropped is collected here; these
                            // names later form the SELECT list that copies the kept data.
                            if (DropColumns && iTableColumn == null)
                            {
                                ColumnsToDelete.Add(ColumnName);
                            }
                        }
                    }

                    #endregion

                    #region Create

                    // Runs the edited CREATE statement, which still carries the original table
                    // name, so the table is recreated under its old name with the changed columns.
                    SqlCommand.CommandText = FinalQuery;
                    SqlCommand.ExecuteNonQuery();

                    if (!new Common().TableExists(ConnectionString,
                        new Contracts.Publictypes.Database.Table {Name = Table.Name}))
                    {
                        throw new Exception("Couldn't create new table!");
                    }

                    #endregion

                    #region Copy current dataset

                    // Retype mode copies with SELECT *, which relies on the new table having the
                    // same column count and order as the old one. Drop mode selects only the kept
                    // columns collected above.
                    SqlCommand.CommandText = string.Format("INSERT INTO `{0}` SELECT {2} FROM `{1}`", Table.Name,
                        TempTableName, !DropColumns ? "*" : string.Join(",", ColumnsToDelete));
                    SqlCommand.ExecuteNonQuery();

                    #endregion

                    #endregion

                    #endregion

                    #region  Work on everything

                    int ExpectedNumber = 0;
                    int ActualNumber = 0;

                    // Both counts wrap the same rowid-ordered select; ExpectedNumber counts the
                    // new table and ActualNumber the temporary one, and any difference stops the
                    // rebuild.
                    SqlCommand.CommandText = "SELECT COUNT(*) FROM (SELECT `_rowid_`,* FROM " + Table.Name +
                                             " ORDER BY `_rowid_` ASC);";
                    ExpectedNumber = Convert.ToInt32(SqlCommand.ExecuteScalar());

                    SqlCommand.CommandText = "SELECT COUNT(*) FROM (SELECT `_rowid_`,* FROM " + TempTableName +
                                             " ORDER BY `_rowid_` ASC);";
                    ActualNumber = Convert.ToInt32(SqlCommand.ExecuteScalar());

                    if (ActualNumber != ExpectedNumber)
                    {
                        throw new Exception("Not all data was copied!");
                    }

                    #region Read all datasets and compare if the data is equal

                    DataSet AllDataSet_Old = null;
                    DataSet AllDataSet_Copy = null;

                    // Both tables are read in rowid order so that row i of the old data lines up
                    // with row i of the copy in the comparison below.
                    SqlCommand.CommandText = "SELECT * FROM " + TempTableName + " ORDER BY `_rowid_` ASC";
                    SqlDataAdapter = new SQLiteDataAdapter(SqlCommand);
                    AllDataSet_Old = new DataSet();
                    SqlDataAdapter.Fill(AllDataSet_Old, TempTableName);

                    SqlCommand.CommandText = "SELECT * FROM " + Table.Name + " ORDER BY `_rowid_` ASC";
                    SqlDataAdapter = new SQLiteDataAdapter(SqlCommand);
                    AllDataSet_Copy = new DataSet();
                    SqlDataAdapter.Fill(AllDataSet_Copy, Table.Name);

                    if (AllDataSet_Old.Tables == null || AllDataSet_Old.Tables.Count <= 0)
                    {
                        throw new Exception("Can't find original table!");
                    }
                    if (AllDataSet_Copy.Tables == null || AllDataSet_Copy.Tables.Count <= 0)
                    {
                        throw new Exception("Can't find copy original table!");
                    }

                    // ActualNumber is reused here as the row index after serving as a count.
                    for (ActualNumber = 0; ActualNumber <= AllDataSet_Old.Tables[0].Rows.Count - 1; ActualNumber++)
                    {
                        var iRow_Old = AllDataSet_Old.Tables[0].Rows[ActualNumber];
                        var iRow_Copy = AllDataSet_Copy.Tables[0].Rows[ActualNumber];

                        foreach (DataColumn Column in AllDataSet_Old.Tables[0].Columns)
                        {
                            var ObjectOld = !(iRow_Old[Column.ColumnName] is DBNull)
                                ? iRow_Old[Column.ColumnName]
                                : null;
                            // In drop mode the dropped columns are skipped; every other old column
                            // must exist in the new table and hold an equal value.
                            if (!DropColumns || Columns.Find(lColumn => lColumn.Name.Equals(Column.ColumnName)) == null)
                            {
                                if (!AllDataSet_Copy.Tables[0].Columns.Contains(Column.ColumnName))
                                {
                                    throw new Exception("Column is missing in new table: " + Column.ColumnName);
                                }

                                var ObjectCopy = !(iRow_Copy[Column.ColumnName] is DBNull)
                                    ? iRow_Copy[Column.ColumnName]
                                    : null;

                                bool Valid = false;

                                // Two NULLs (DBNull mapped to null above) count as equal.
                                if (ObjectCopy == null && ObjectOld == null)
                                {
                                    Valid = true;
                                }
                                else
                                {
                                    // Byte arrays are compared element by element, since Equals on
                                    // arrays would only compare references.
                                    if (ObjectOld.GetType() == typeof(byte[]))
                                    {
                                        Valid = ((byte[])ObjectOld).SequenceEqual((byte[])ObjectCopy);
                                    }
                                    else if (ObjectOld.GetType() == typeof(DateTime))
                                    {
                                        Valid = DateTime.Equals(Convert.ToDateTime(ObjectOld),
                                            Convert.ToDateTime(ObjectCopy));
                                    }
                                    else
                                    {
                                        // Values that differ in .NET type but print the same still
                                        // pass, e.g. a long 5 read from the old table and a double
                                        // 5 after a retype to REAL both convert to the string "5".
                                        Valid = ObjectOld.Equals(ObjectCopy) ||
                                                (ObjectCopy != null && string.Equals(Convert.ToString(ObjectOld),
                                                    Convert.ToString(ObjectCopy)));
                                    }
                                }

                                if (!Valid)
                                {
                                    throw new Exception(string.Format("Old and new value are not equal! {0} -> {1}",
                                        ObjectOld, ObjectCopy));
                                }
                            }
                        }
                    }

                    #endregion

                    #region Drop temp table again

                    // The temporary table is dropped only after every row and column has been
                    // verified, so on any earlier failure the original data remains under the
                    // temporary name.
                    SqlCommand.CommandText = "Drop Table " + TempTableName;
                    SqlCommand.ExecuteNonQuery();

                    if (new Common().TableExists(ConnectionString,
                        new Contracts.Publictypes.Database.Table {Name = TempTableName}))
                    {
                        throw new Exception("Couldn't drop old table!");
                    }

                    #endregion

                    #region Vacuum

                    // VACUUM rebuilds the database file and releases the pages that the dropped
                    // temporary table used.
                    SqlCommand.CommandText = "vacuum";
                    SqlCommand.ExecuteNonQuery();

                    #endregion

                    #endregion
                }
                else
                {
                    throw new Exception("Column to update does not exist!");
                }

                return true;
            }
            catch (Exception ex)
            {
                // Every failure here is labelled "[ChangeColumnType]", whether the call came from
                // ChangeColumnType or from DeleteColumn, and the caller then appends its own
                // label.
                throw new Exception(
                    string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [ChangeColumnType]"),
                    ex);
            }
            finally
            {
                HangUp();
            }
        }
    }
}
