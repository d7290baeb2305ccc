/*
 * Brings a database up to a required version by running ordered migration steps. CheckDatabase
 * reads the stored version through a short-lived Database instance and rejects anything below
 * 6.4.0.0. It then runs, oldest first, each step whose target version is above the stored one,
 * passing the connection string and this updater to each. Finally it writes the caller's required
 * version and a timestamp back into the database. Progress goes out through the Notification
 * event, and diagnostics go to DSU.log in a SybeTro folder.
 */
using System;
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.Contracts.Database;
using Finanzmanager.Database;
using System.IO;
using Finanzmanager.Utilities.Logging;
using Finanzmanager.Contracts.Publictypes;
using Finanzmanager.Utilities;
using Finanzmanager.DSU.Version;

namespace Finanzmanager.DSU
{
    public class Updater : IDatabaseUpdater
    {
        #region Construction and Destruction

        public Updater()
        {
            // The log directory comes from "appdata" and falls back to "tmp"; if both are empty,
            // construction throws and no Updater exists.
            string Path = System.Environment.GetEnvironmentVariable("appdata");

            if (string.IsNullOrEmpty(Path))
            {
                Path = System.Environment.GetEnvironmentVariable("tmp");
            }
            if (string.IsNullOrEmpty(Path))
            {
                throw new Exception("Das Verzeichnis für das Logfile konnte nicht gestzt werden!");
            }
            Path = System.IO.Path.Combine(Path, "SybeTro");
            // Creates the folder before building the logger so the log file's directory exists.
            if (!Directory.Exists(Path))
            {
                Directory.CreateDirectory(Path);
            }
            LogWriter = new Logger(Logger.ELogLevel.MOST, "0", System.IO.Path.Combine(Path, "DSU.log"));
        }

        #endregion

        #region Interface IDatabaseUpdater
        public event Finanzmanager.Contracts.Publictypes.Database.NotificationEventHandler Notification;
        #endregion

        #region Properties

        internal Logger LogWriter { get; private set; }

        #endregion

        #region Public routines

        public bool CheckDatabase(System.Version RequiredVersion, string Path, string Password, string ConnectionString)
        {
            try
            {
                DatabaseInfo Info = null;

                // The database is disposed before any migration starts; the steps get only
                // ConnectionString, not Password or Path.
                using (IDatabase database = new Database.Database())
                {
                    Info = database.GetDatabaseInfos(Password, Path);
                }
                if (Info == null)
                {
                    throw new Exception("Datenbankinformationen konnten nicht geholt werden! Function[CheckDatabase]");
                }
                if (Info.Version < new System.Version(6, 4, 0, 0))
                {
                    throw new Exception("Database too old! No update possible! [" + Info.Version.ToString() + "]");
                }
                LogWriter.WriteLog("", Logger.ELogLevel.MOST);
                LogWriter.WriteLog(string.Format("Aktuelle Version der Datenbank -> [{0}] ...", Info.Version.ToString()), Logger.ELogLevel.NORMAL);
                if (Info.Version < new System.Version(6, 5, 0, 0))
                {
                    Notification?.Invoke("Updating database to version 6.5.0.0 ...");
                    if (!new Version_6_5_0(ConnectionString, this).Execute())
                    {
                        // A failed step returns false right away, so the version and timestamp are
                        // not written.
                        return false;
                    }
                }
                if (Info.Version < new System.Version(6, 5, 1, 0))
                {
                    Notification?.Invoke("Updating database to version 6.5.1.0 ...");
                    if (!new Version_6_5_1(ConnectionString, this).Execute())
                    {
                        return false;
                    }
                }
                if (Info.Version < new System.Version(6, 6, 0, 0))
                {
                    Notification?.Invoke("Updating database to version 6.6.0.0 ...");
                    if (!new Version_6_6_0(ConnectionString, this).Execute())
                    {
                        return false;
                    }
                }
                if (Info.Version < new System.Version(6, 7, 0, 0))
                {
                    Notification?.Invoke("Updating database to version 6.7.0.0 ...");
                    if (!new Version_6_7_0(ConnectionString, this).Execute())
                    {
                        return false;
                    }
                }

                if (!WriteDatabaseVersion(Password, Path, RequiredVersion.ToString()))
                {
                    throw new Exception("Could not store value 'version' into database");
                }
                Notification?.Invoke("Update successful.");
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion

        #region Interface routines

        /// <summary>
        /// Invoke event 'Notification'
        /// </summary>
        internal void RaiseNotification(string Message)
        {
            // Lets other code in this assembly raise Notification, because C# only allows an event
            // to be invoked inside its declaring class.
            Notification?.Invoke(Message);
        }

        #endregion

        #region Workers
        private bool WriteDatabaseVersion(string Password, string Path, string Version)
        {
            try
            {
                using (IDatabase database = new Database.Database())
                {

                    // This write's result is ignored; only the Version write decides the return
                    // value. DateTime.ToString uses the current culture's format.
                    database.WriteDatabaseInfoValue(Password, Path, "LastStructureUpdate", DateTime.Now.ToString());
                    return database.WriteDatabaseInfoValue(Password, Path, "Version", Version);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged at FATAL and turned into false, which CheckDatabase then
                // turns back into an exception.
                LogWriter.WriteLog("Function [WriteDatabaseVersion]" + ex.Message, Logger.ELogLevel.FATAL);
                return false;
            }
        }
        #endregion
    }
}
