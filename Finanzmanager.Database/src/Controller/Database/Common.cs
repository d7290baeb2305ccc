/*
 * Inspects and maintains SQLite database files through the connection, command and reader fields
 * inherited from ControllerBase. It detects whether a file is password-protected, checks a
 * password, lists tables, creates a new file, and reads or writes key/value rows of the
 * DatabaseInfos table. Every public method builds a fresh connection into the shared SqlConnection
 * field and calls HangUp in a finally block, so each call replaces the connection of the one
 * before. Where one method calls another (GetDatabaseInfos calling HasDatabasePassword,
 * WriteDatabaseInfoValue calling DatabaseInfoKeyExists), the nested call runs before the caller
 * assigns its own connection, because the nested call overwrites that field and hangs up.
 */
using System.Data;
using System.Data.SQLite;
using System.IO;
using System;
using System.Linq;
using System.Collections.Generic;
using Finanzmanager.Contracts.Publictypes.Database;

namespace Finanzmanager.Database.Controller.Database
{
    public class Common : ControllerBase
    {
        /// <summary>
        /// Judges from the file's first text line whether it is encrypted. A plain SQLite file
        /// begins with the header text "SQLite format 3", which gives false; any other non-empty
        /// start gives true. A blank or whitespace path returns false without touching the disk.
        /// </summary>
        public bool HasDatabasePassword(string file)
        {
            if (string.IsNullOrWhiteSpace(file)) return false;
            else
            {
                // Create temp connection
                string ConnectionString = string.Format("Data Source={0};Version=3;", file);

                // Any exception in this block is taken to mean that a password is needed, and the
                // method returns true. That covers a failure to open the file stream as well as a
                // failure of the password-less connection.
                try
                {
                    FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Read);
                    StreamReader sr = new StreamReader(fs);

                    // ReadLine stops at the first line break, so for a plain file the string
                    // starts with "SQLite format 3" followed by binary header bytes. An empty file
                    // yields null here.
                    string header = sr.ReadLine();
                    sr.Close();
                    fs.Dispose();

                    // With no first line to judge by, the file is opened without a password and
                    // its schema is read. Success gives false, and a throw reaches the catch
                    // below, which gives true.
                    if (string.IsNullOrEmpty(header))
                    {
                        SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
                        SqlConnection.Open();

                        DataTable tableSchema = SqlConnection.GetSchema("Tables");

                        return false; // No password, but no ERROR (Not a DB File !!!)
                    }
                    else return !header.StartsWith("SQLite format 3");
                }
                catch (Exception)
                {
                    // Throws an exception only if a password is needed
                    // catch only Exceptions because it's not a failure
                    return true;
                }
                finally
                {
                    HangUp();
                }
            }
        }

        /// <summary>
        /// Returns true when Path opens with the given password and its table schema can be read.
        /// Any exception from either step gives false.
        /// </summary>
        public bool CheckDBPasswort(string Password, string Path)
        {
            // Create temp connection
            string ConnectionString = string.Format("Data Source={0};Version=3;Password={1}", Path, Password);

            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

            // The schema read after Open makes SQLite read the file with the supplied key, so a
            // wrong password throws inside this block by that point and becomes false.
            try
            {
                // Try to open connection
                SqlConnection.Open();

                // Get list of tables in the connected Database
                DataTable tableSchema = SqlConnection.GetSchema("Tables");
                
                // No failed Exception was thrown
                return true;
            }
            catch
            {
                // Exception was thrown, auth failed
                return false;
            }
            finally
            {
                HangUp();
            }
        }
        /// <summary>
        /// Lists tables from the "Tables" schema collection of the database named in
        /// ConnectionString. With SkipSystemTables true (the default), only rows whose TABLE_TYPE
        /// equals "TABLE" after upper-casing are kept: a row typed "table" passes, and rows of
        /// other types are dropped. With false, every row is returned. Failures are rethrown with
        /// the original message plus a line naming the function, and the original stays as the
        /// inner exception.
        /// </summary>
        public List<Finanzmanager.Contracts.Publictypes.Database.Table> GetAllTables(string ConnectionString, bool SkipSystemTables = true)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            try
            {
                SqlConnection.Open();

                DataTable tableSchema = SqlConnection.GetSchema("Tables");
                List<Finanzmanager.Contracts.Publictypes.Database.Table> tables = new List<Finanzmanager.Contracts.Publictypes.Database.Table>();
                foreach (DataRow row in tableSchema.Rows)
                {
                    if (!SkipSystemTables || row["TABLE_TYPE"].ToString().ToUpper() == "TABLE")
                    {
                        tables.Add(new Finanzmanager.Contracts.Publictypes.Database.Table()
                        {
                            Name = row["TABLE_NAME"].ToString()
                        });
                    }
                }

                return tables;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [GetAllTables]"), ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Works like GetAllTables with system tables skipped, but also drops every table whose
        /// name Utilities.Common.IsNumeric accepts, so only tables with non-numeric names come
        /// back.
        /// </summary>
        public List<Finanzmanager.Contracts.Publictypes.Database.Table> GetSpecialTables(string ConnectionString)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            try
            {
                SqlConnection.Open();

                DataTable tableSchema = SqlConnection.GetSchema("Tables");
                List<Finanzmanager.Contracts.Publictypes.Database.Table> tables = new List<Finanzmanager.Contracts.Publictypes.Database.Table>();
                foreach (DataRow row in tableSchema.Rows)
                {
                    if (row["TABLE_TYPE"].ToString().ToUpper() == "TABLE" && !Utilities.Common.IsNumeric(row["TABLE_NAME"]))
                    {
                        tables.Add(new Finanzmanager.Contracts.Publictypes.Database.Table()
                        {
                            Name = row["TABLE_NAME"].ToString()
                        });
                    }
                }

                return tables;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("{0}{1}{2}", ex.Message, Environment.NewLine, "Function: [GetSpecialTables]"), ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Creates a database file and returns true; any exception passes unchanged to the caller.
        /// Path must be non-blank and its directory must exist, and FileInfo resolves a relative
        /// name against the current directory. The extension test is exact and case-sensitive:
        /// "data.db3" stays as it is, "data" becomes "data.db3", and "data.DB3" becomes
        /// "data.DB3.db3".
        /// </summary>
        public bool CreateDatabase(string Path, string Password)
        {
            try
            {
                string ConnectionString = string.Empty;

                // --> check Path
                if(string.IsNullOrWhiteSpace(Path))
                    throw new Exception("No database path!!!");
                FileInfo fileInfo = new FileInfo(Path);

                // --> check directory
                if (!Directory.Exists(fileInfo.DirectoryName))
                    throw new Exception("Directory does not exists!");

                // --> check database extension
                if (!fileInfo.Extension.Equals(".db3"))
                    fileInfo = new FileInfo(Path + ".db3");

                // --> create database
                SQLiteConnection.CreateFile(fileInfo.FullName);

                // REMARKS: Set password first, otherwise the password change won't work

                // --> set password
                if (!string.IsNullOrWhiteSpace(Password))
                {
                    // --> create secure database connection

                    ConnectionString = string.Format("Data Source={0};Version=3;", fileInfo.FullName);
                    // This branch runs only for a non-blank Password; without one the new file
                    // gets no password.
                    SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

                    // --> open secure database connection
                    SqlConnection.Open();
                    SqlConnection.ChangePassword(Password);

                    // --> close secure database connection
                    SqlConnection.Close();
                }

                // The file is reopened with the same password, and a null Password formats as an
                // empty "Password=" entry. The schema read that follows then throws if the key set
                // above does not open the file.
                ConnectionString = string.Format("Data Source={0};Version=3;Password={1}", fileInfo.FullName, Password);
                SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));


                // Open the connection
                SqlConnection.Open();

                // Needed to set changes
                DataTable tableSchema = SqlConnection.GetSchema("Tables");

                // Close the connection
                SqlConnection.Close();

                // Assume success if nothing was thrown
                return true;
            }
            // Catch all Exceptions and rethrow the same one to be handled by caller
            catch (Exception) { throw; }
        }
        /// <summary>
        /// Fills a DatabaseInfo from the rows of DatabaseInfos. If Path is blank, or
        /// HasDatabasePassword reports protection while Password is null or empty, an empty
        /// DatabaseInfo is returned and the table is never queried. Keys are compared
        /// case-insensitively and unknown keys are ignored. Read or parse errors are rethrown under
        /// a general message, with the original as the inner exception.
        /// </summary>
        public DatabaseInfo GetDatabaseInfos(string Password, string Path)
        {
            if (string.IsNullOrWhiteSpace(Path)
                || (HasDatabasePassword(Path) && string.IsNullOrEmpty(Password)))
                return new DatabaseInfo();

            // Create temp connection
            string ConnectionString = string.Format("Data Source={0};Version=3;Password={1}", Path, Password);

            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

            SqlCommand = new SQLiteCommand();
            DatabaseInfo databaseInfo = new DatabaseInfo();
            // The version parts start at zero, so a stored "1.2.3" yields 1.2.3.0.
            int major = 0;
            int minor = 0;
            int build = 0;
            int revision = 0;

            try
            {
                SqlConnection.Open();

                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.CommandText = "Select * FROM DatabaseInfos";
                SqlCommand.Connection = SqlConnection;

                SqlDataReader = SqlCommand.ExecuteReader();

                // Each row is routed by its Key. A NULL ReverseBookDate becomes the current time
                // and a NULL MasterPW-Accounts becomes an empty string; other values go through
                // Convert or ToString.
                while (SqlDataReader.Read())
                {
                    if (SqlDataReader["Key"].ToString().ToLower() == "Version".ToLower())
                    {
                        // Only the first four dot-separated parts are used, so "1.2.3.4.5" gives
                        // 1.2.3.4. A non-numeric part such as "1.x" makes Convert.ToInt32 throw,
                        // which ends the whole read.
                        List<string> tokens = SqlDataReader["Value"].ToString().Split('.').ToList();

                        for (int i = 0; i <= tokens.Count - 1; i++)
                        {
                            switch (i)
                            {
                                case 0: major = Convert.ToInt32(tokens[i]); continue;
                                case 1: minor = Convert.ToInt32(tokens[i]); continue;
                                case 2: build = Convert.ToInt32(tokens[i]); continue;
                                case 3: revision = Convert.ToInt32(tokens[i]); continue;
                                default: continue;
                            }
                        }

                        // Remarks:
                        // Error: System.ArgumentException: 'Version's parameters must be greater than or equal to zero.'
                        // in case a wrong password is inserted
                        databaseInfo.Version = new Version(major, minor, build, revision);
                    }
                    else if (SqlDataReader["Key"].ToString().ToLower() == ("ReverseBookDate").ToLower())
                        databaseInfo.ReverseBookDate = (SqlDataReader["Value"].GetType().IsEquivalentTo(typeof(DBNull)) ? DateTime.Now : Convert.ToDateTime(SqlDataReader["Value"]));
                    else if (SqlDataReader["Key"].ToString().ToLower() == "MasterPW-Accounts".ToLower())
                        databaseInfo.MasterPW_Accounts = SqlDataReader["Value"] is DBNull ? "" : SqlDataReader["Value"].ToString();
                    else if (SqlDataReader["Key"].ToString().ToLower() == "CreatedOn".ToLower())
                    {
                        // A date is taken only if the value is non-NULL, passes
                        // Utilities.Common.IsDate and has a year above 1. So "0001-01-01" leaves
                        // CreatedOn unset by this row.
                        var Value = SqlDataReader["Value"] is DBNull ? null : SqlDataReader["Value"].ToString();
                        if (Value != null && Utilities.Common.IsDate(Value))
                        {
                            if (Convert.ToDateTime(Value).Year > 1)
                                databaseInfo.CreatedOn = Convert.ToDateTime(Value);
                        }
                    }
                    else if (SqlDataReader["Key"].ToString().ToLower() == "LastStructureUpdate".ToLower())
                    {
                        // The same checks as for CreatedOn apply here to LastStructureUpdate.
                        var Value = SqlDataReader["Value"] is DBNull ? null : SqlDataReader["Value"].ToString();
                        if (Value != null && Utilities.Common.IsDate(Value))
                        {
                            if (Convert.ToDateTime(Value).Year > 1)
                                databaseInfo.LastStructureUpdate = Convert.ToDateTime(Value);
                        }
                    }
                }
                SqlDataReader.Close();
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("An error occurred while trying to read the database informations.{0}{1}", Environment.NewLine, ex.Message), ex);
            }
            finally
            {
                HangUp();
            }

            return databaseInfo;
        }

        /// <summary>
        /// Inserts or updates one key/value row. The existence check through DatabaseInfoKeyExists
        /// runs first, with its own connection and HangUp, and only afterwards does this method
        /// assign its connection, so the check cannot replace it. A null Key or Value is stored as
        /// an empty string. Returns true when the statement affected at least one row and false
        /// otherwise; errors are rethrown with the table name in the message.
        /// </summary>
        protected internal bool WriteDatabaseInfoValue(string ConnectionString, string Key, string Value)
        {
            try
            {
                string Query = string.Empty;

                if (!DatabaseInfoKeyExists(ConnectionString, Key))
                    Query = "INSERT INTO DatabaseInfos ([Key], [Value]) Values (@Key, @Value)";
                else
                    Query = "UPDATE DatabaseInfos SET [Value]=@Value WHERE [Key]=@Key";

                SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

                SqlCommand = new SQLiteCommand();
                if (SqlConnection.State != ConnectionState.Open)
                    SqlConnection.Open();

                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.Connection = SqlConnection;
                SqlCommand.CommandText = Query;
                SqlCommand.Parameters.AddWithValue("@Key", Key ?? string.Empty);
                SqlCommand.Parameters.AddWithValue("@Value", Value ?? string.Empty);

                return SqlCommand.ExecuteNonQuery() > 0;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Unable to write key/value pair to table 'DatabaseInfos'!{0}{1}", Environment.NewLine, ex.Message), ex);
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Returns the Value stored for Key, which is matched case-insensitively both in SQL and
        /// again in code: "version" finds a row keyed "Version". It returns DefaultValue when that
        /// row's Value is NULL and null when no row has the key. The reader is closed in finally
        /// before HangUp, also when the method returns from inside the loop.
        /// </summary>
        protected internal string GetDatabaseInfoValue(string ConnectionString, string Key, string DefaultValue = "")
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            try
            {
                SqlConnection.Open();

                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.CommandText = "Select * FROM DatabaseInfos Where [Key] = @Key COLLATE NOCASE";
                SqlCommand.Parameters.AddWithValue("@Key", Key ?? string.Empty);
                SqlCommand.Connection = SqlConnection;

                SqlDataReader = SqlCommand.ExecuteReader();

                while (SqlDataReader.Read())
                {
                    if (!SqlDataReader["Key"].GetType().Equals(typeof(DBNull)))
                    {
                        if (SqlDataReader["Key"].ToString().ToLower() == Key.ToLower())
                        {
                            if (SqlDataReader["Value"].GetType().Equals(typeof(DBNull)))
                                return DefaultValue;
                            else
                                return SqlDataReader["Value"].ToString();
                        }
                    }
                }

                return null;
            }
            catch (Exception ex)
            {
                throw new Exception("Error in Function [GetDatabaseInfoValue]!", ex);
            }
            finally
            {
                if (SqlDataReader != null)
                    if (!SqlDataReader.IsClosed)
                        SqlDataReader.Close();

                HangUp();
            }
        }

        /// <summary>
        /// Tells whether DatabaseInfos holds a row for Key, ignoring case. Only the first returned
        /// row is examined, because the loop body returns on its first pass. That pass gives true
        /// if the row's Key lowercases to the same text as Key, and false if the Key is NULL. No
        /// rows at all gives false.
        /// </summary>
        public bool DatabaseInfoKeyExists(string ConnectionString, string Key)
        {
            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));
            SqlCommand = new SQLiteCommand();
            try
            {
                SqlConnection.Open();

                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.CommandText = "Select * FROM DatabaseInfos Where [Key] = @Key COLLATE NOCASE";
                SqlCommand.Parameters.AddWithValue("@Key", Key ?? string.Empty);
                SqlCommand.Connection = SqlConnection;

                SqlDataReader = SqlCommand.ExecuteReader();

                while (SqlDataReader.Read())
                {
                    if (!SqlDataReader["Key"].GetType().Equals(typeof(DBNull)))
                    {
                        return SqlDataReader["Key"].ToString().ToLower() == Key.ToLower();
                    }
                    return false;
                }

                return false;
            }
            catch (Exception ex)
            {
                throw new Exception("Error in Function [DatabaseInfoKeyExists]!", ex);
            }
            finally
            {
                if (SqlDataReader != null)
                    if (!SqlDataReader.IsClosed)
                        SqlDataReader.Close();

                HangUp();
            }
        }
    }
}
