using Finanzmanager.Contracts.Publictypes.Database;
using System;

namespace Finanzmanager.Contracts.Database
{
    /// <summary>
    /// Brings an existing database up to RequiredVersion. It receives both Path with Password and a
    /// ConnectionString, so callers must keep them pointing at the same file. Progress is reported
    /// through Notification, which should be subscribed before CheckDatabase is called to receive
    /// every message.
    /// </summary>
    public interface IDatabaseUpdater
    {
        /// <summary>
        /// Wird aufgerufen wenn der Datenbankupdater eine Notification aufruft
        /// </summary>
        event NotificationEventHandler Notification;
        /// <summary>
        /// Prüft ob die Datenbank aktualisiert werden soll
        /// </summary>
        /// <param name="RequiredVersion">Version um in DB-Version zu prüfen</param>
        /// <param name="Path">Datenbankpfad</param>
        /// <param name="Password">Datenbankpasswort</param>
        /// <param name="ConnectionString">Connection-String</param>
        /// <returns>true wenn alle Aktuallisierungen vollendet wurden, ansonsten false</returns>
        bool CheckDatabase(Version RequiredVersion, string Path, string Password, string ConnectionString);
    }
}
