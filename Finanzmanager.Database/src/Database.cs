/*
 * Exposes the database-level operations of IDatabase by creating a fresh Controller.Database
 * controller for each call and returning its result unchanged. Password checks and changes,
 * creation, compaction and table listing go through Common or Edit. Database info values are read
 * and written by key through Common. Exceptions from the controllers are rethrown to the caller
 * rather than handled here, and the instance keeps no state besides its disposal flag.
 */
using System;
using System.Collections.Generic;
namespace Finanzmanager.Database
{
    public class Database : Contracts.Database.IDatabase, IDisposable
    {
        public bool ChangePassword(string OldPassword, string NewPassword, string Path)
        {
            try
            {
                // Each call gets its own controller instance, so nothing is carried over between
                // calls.
                Controller.Database.Edit lEdit = new Controller.Database.Edit();
                return lEdit.ChangePassword(OldPassword, NewPassword, Path);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        public bool CheckDBPasswort(string Password, string Path)
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();
                return lCommon.CheckDBPasswort(Password, Path);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        /// <summary>
        /// ThrowExceptionOnError defaults to true and is only passed on. Whether a failure throws
        /// or returns false is left to Edit.CompactDatabase.
        /// </summary>
        public bool CompactDatabase(string Path, string Password, bool ThrowExceptionOnError = true)
        {
            try
            {
                Controller.Database.Edit lEdit = new Controller.Database.Edit();
                return lEdit.CompactDatabase(Path, Password, ThrowExceptionOnError);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        /// <summary>
        /// Password defaults to an empty string and is passed on unchanged.
        /// </summary>
        public bool CreateDatabase(string Path, string Password = "")
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();
                return lCommon.CreateDatabase(Path, Password);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        public bool hasDatabasePassword(string Path)
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();   
                return lCommon.HasDatabasePassword(Path);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        /// <summary>
        /// SkipSystemTables defaults to true and is passed on unchanged to Common.GetAllTables.
        /// </summary>
        public List<Contracts.Publictypes.Database.Table> GetAllTables(string ConnectionString, bool SkipSystemTables = true)
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();   
                return lCommon.GetAllTables(ConnectionString, SkipSystemTables);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        public List<Contracts.Publictypes.Database.Table> GetSpecialTables(string ConnectionString)
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();   
                return lCommon.GetSpecialTables(ConnectionString);
            }
            catch (Exception ex) 
            { 
                throw ex; 
            }
        }

        public Contracts.Publictypes.Database.DatabaseInfo GetDatabaseInfos(string Password, string Path)
        {
            try
            {
                Controller.Database.Common lCommon = new Controller.Database.Common();   
                return lCommon.GetDatabaseInfos(Password, Path);
            }
            catch 
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a SQLite connection string from the path and password and delegates to the
        /// three-argument overload below. Example: path C:\data\fin.db with password abc gives Data
        /// Source=C:\data\fin.db;Version=3;Password=abc.
        /// </summary>
        public bool WriteDatabaseInfoValue(string Password, string Path, string Key, string Value)
        {
            return WriteDatabaseInfoValue(string.Format("Data Source={0};Version=3;Password={1}", Path, Password), Key, Value);
        }

        /// <summary>
        /// DefaultValue is passed to Common and is an empty string when the caller gives none.
        /// </summary>
        public string GetDatabaseInfoValue(string ConnectionString, string Key, string DefaultValue = "")
        {
            Controller.Database.Common lCommon = new Controller.Database.Common();
            return lCommon.GetDatabaseInfoValue(ConnectionString, Key, DefaultValue);
        }

        public bool DatabaseInfoKeyExists(string ConnectionString, string Key)
        {
            Controller.Database.Common lCommon = new Controller.Database.Common();
            return lCommon.DatabaseInfoKeyExists(ConnectionString, Key);
        }

        public bool WriteDatabaseInfoValue(string ConnectionString, string Key, string Value)
        {
            Controller.Database.Common lCommon = new Controller.Database.Common();
            return lCommon.WriteDatabaseInfoValue(ConnectionString, Key, Value);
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
        /// Suppresses finalization after Dispose(true) has run.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
