/*
 * Declares the database contract. For a database file given by path it covers creating,
 * compacting, password checks and changes, and reading a DatabaseInfo. For a connection string it
 * lists tables as ITable.Table descriptions, split into year tables, special tables and all
 * tables.
 */
using System.Collections.Generic;
using Contracts.Publictypes;

namespace Contracts.Database {
    public interface IDatabase {
        bool CreateDatabase( string Path, string Password = "" );

        bool CompactDatabase( string sInputName, string sOutputName, string Password, bool ShowErrMessage = true );

        bool hasDatabasePassword( string Path );

        bool ChangeDBPasswort( string OldPassword, string NewPassword, string Path );

        bool CheckDBPasswort( string Password, string Path );

        DatabaseInfo GetDBInfos( string Password, string Path );

        List<ITable.Table> GetYearTables( string ConnectionString );

        List<ITable.Table> GetSpecialTables( string ConnectionString );

        /// <summary>
        /// SkipSystemTables defaults to true when the caller leaves it out.
        /// </summary>
        List<ITable.Table> GetAllTables( string ConnectionString, bool SkipSystemTables = true );
    }
}
