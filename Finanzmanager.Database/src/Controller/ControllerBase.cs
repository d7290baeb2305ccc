/*
 * Holds the SQLite connection, command, reader and adapter that derived controllers fill for one
 * operation, and tears them down again. A derived method sets these properties, runs its statement
 * and calls HangUp in a finally block, so the instance starts empty for its next call.
 * ParseViaFramework pulls the Data Source out of a connection string and classifies its drive. It
 * answers true only for a UNC path or a network drive, and callers pass that as the second
 * SQLiteConnection constructor argument.
 */
using System;
using System.Linq;
using System.IO;
namespace Finanzmanager.Database.Controller
{
    public class ControllerBase
    {
        public ControllerBase()
        {

        }

        protected internal System.Data.SQLite.SQLiteConnection SqlConnection { get; set; }
        protected internal System.Data.SQLite.SQLiteCommand SqlCommand { get; set; }
        protected internal System.Data.SQLite.SQLiteDataReader SqlDataReader { get; set; }
        protected internal System.Data.SQLite.SQLiteDataAdapter SqlDataAdapter { get; set; }

        /// <summary>
        /// Returns Network for a path starting with two backslashes. Otherwise it returns the type
        /// of the first drive whose root name, such as C:\, prefixes the path, ignoring case. Empty
        /// input, a relative path or any exception from the drive query gives Unknown.
        /// </summary>
        private DriveType GetDriveType(String Path)
        {
            try
            {
                if (String.IsNullOrEmpty(Path))
                {
                    return DriveType.Unknown;
                }

                if (Path.StartsWith("\\\\"))
                {
                    return DriveType.Network;
                }

                DriveInfo lDriveInfo = (from DriveInfo di in DriveInfo.GetDrives()
                                        where Path.StartsWith(di.Name, StringComparison.OrdinalIgnoreCase)
                                        select di).FirstOrDefault();

                if (lDriveInfo == null)
                {
                    return DriveType.Unknown;
                }

                return lDriveInfo.DriveType;
            }
            catch (Exception)
            {
                return DriveType.Unknown;
            }
        }
        /// <summary>
        /// Splits on ';' and then on '=', and returns the text after the first '=' of the first
        /// pair whose key is exactly "Data Source", with case and spaces counted. Example: "Data
        /// Source=C:\db\fin.sqlite;Version=3" yields C:\db\fin.sqlite. "data source=..." or " Data
        /// Source=..." yields null, as does empty input.
        /// </summary>
        private String GetDataSource(String Connection)
        {
            try
            {
                if (String.IsNullOrEmpty(Connection))
                {
                    return null;
                }

                String[] lStrings = Connection.Split(';');

                foreach (String item in lStrings)
                {
                    if (!String.IsNullOrEmpty(item) && item.Contains("="))
                    {
                        String[] lKey = item.Split('=');

                        if (lKey.Length > 1)
                        {
                            if (lKey[0] == "Data Source")
                            {
                                return lKey[1];
                            }
                        }
                    }
                }

                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// A missing Data Source passes null to GetDriveType, which gives Unknown, so the result is
        /// false.
        /// </summary>
        public Boolean ParseViaFramework(String Connection)
        {
            try
            {
                if (GetDriveType(GetDataSource(Connection)) == DriveType.Network)
                {
                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Releases the reader before the command and the connection it reads from. Each reference
        /// is set to null, so a repeated call does nothing and the next operation starts from empty
        /// properties.
        /// </summary>
        protected internal void HangUp()
        {
            if (SqlDataReader != null)
            {
                if (!SqlDataReader.IsClosed)
                {
                    SqlDataReader.Close();
                }
                SqlDataReader.Dispose();
                SqlDataReader = null;
            }
            if (SqlDataAdapter != null)
            {
                SqlDataAdapter.Dispose();
                SqlDataAdapter = null;
            }
            if (SqlCommand != null)
            {
                SqlCommand.Dispose();
                SqlCommand = null;
            }
            if (SqlConnection != null)
            {
                if (SqlConnection.State == System.Data.ConnectionState.Open)
                {
                    SqlConnection.Close();
                }
                SqlConnection.Dispose();
                SqlConnection = null;
            }
        }

    }
}
