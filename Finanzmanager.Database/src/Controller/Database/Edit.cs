/*
 * Runs maintenance on an existing SQLite file opened with the caller's password: compacting it
 * with VACUUM, or replacing its password. Each method builds its own connection in the inherited
 * SqlConnection field and calls HangUp in finally on every path.
 */
using System.Data.SQLite;
using System;

namespace Finanzmanager.Database.Controller.Database
{
    public class Edit : ControllerBase
    {
        // Call this function to compact the database file
        public bool CompactDatabase(string Path, string Password, bool ThrowExecptionOnError = true)
        {
            // Create connection
            string ConnectionString = "Data Source=" + Path + ";Version=3;Password=" + Password;

            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

            try
            {
                // Open the connection
                SqlConnection.Open();

                // Rebuild the database file
                SqlCommand = new SQLiteCommand("vacuum;");
                SqlCommand.Connection = SqlConnection;
                // VACUUM rewrites the database file from its contents and drops free pages, so it
                // runs only after the supplied password lets the connection read the file.
                SqlCommand.ExecuteNonQuery();

                // Everything was fine
                return true;
            }
            catch (Exception ex)
            {
                // When ThrowExecptionOnError is false, any failure from opening or VACUUM becomes
                // a false result. Otherwise the failure is rethrown with a cleanup message and the
                // original as the inner exception.
                if (ThrowExecptionOnError)
                    throw new Exception(string.Format("Unable to clean up database!{0}{1}", Environment.NewLine, ex.Message), ex);

                return false;
            }
            finally
            {
                HangUp();
            }
        }

        /// <summary>
        /// Opens Path with OldPassword and rekeys it to NewPassword, returning true. A failure in
        /// either step is rethrown with the original as the inner exception.
        /// </summary>
        public bool ChangePassword(string OldPassword, string NewPassword, string Path)
        {
            // Create temp connection
            string ConnectionString = string.Format("Data Source={0};Version=3;Password={1}", Path, OldPassword);

            SqlConnection = new SQLiteConnection(ConnectionString, ParseViaFramework(ConnectionString));

            try
            {
                // Open the connection
                SqlConnection.Open();

                // Change password
                SqlConnection.ChangePassword(NewPassword);

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Unable to change password!{0}{1}", Environment.NewLine, ex.Message), ex);
            }
            finally
            {
                HangUp();
            }
        }
    }
}
