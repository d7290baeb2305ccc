using System;
using System.Collections.Generic;

namespace Finanzmanager.Contracts.Database
{
    public interface IDatabase : IDisposable
    {
        /// <summary>
        /// Erstellt eine Datenbank
        /// </summary>
        /// <param name="Path">Datenbankpfad</param>
        /// <param name="Password">Passwort der Datenbank</param>
        /// <returns>true wenn die Datenbank erstellt wurde</returns>
        /// <exception cref="Finanzmanager.DbInteraction.Exceptions.DatabaseConnectionException">Verbindung konnte nicht hergestellt werden</exception>
        /// <exception cref="Finanzmanager.DbInteraction.Exceptions.DatabaseExists">Datenbank existiert bereits</exception>
        bool CreateDatabase(string Path, string Password = "");
        /// <summary>
        /// Komprimiert die Datenbank
        /// </summary>
        /// <param name="Path">Datenbankpfad</param>
        /// <param name="Password">Datenbankpasswort</param>
        /// <param name="ThrowExceptionOnError">Soll eine Exception geworfen werden wenn der Prozess nicht Erfolgreich war (Standard: true)</param>
        /// <returns>true wenn die Datenbank komprimiert wurde</returns>
        bool CompactDatabase(string Path, string Password, bool ThrowExceptionOnError = true);
        /// <summary>
        /// Ermittelt ob die Datenbank ein Passwort enthält
        /// </summary>
        /// <param name="Path">Pfad der Datenbank</param>
        /// <returns>true wenn die Datenbank ein Passwort enthält, ansonsten false</returns>
        bool hasDatabasePassword(string Path);
        /// <summary>
        /// Ändert das Datenbankpasswort
        /// </summary>
        /// <param name="OldPassword">Altes Datenbankpasswort</param>
        /// <param name="NewPassword">Neues Datenbankpasswort (empty string ("") um Passwort zu entfernen)</param>
        /// <param name="Path">Datenbankpfad</param>
        /// <returns>true wenn das Passwort geändert wurde, ansonsten false</returns>
        bool ChangePassword(string OldPassword, string NewPassword, string Path);
        /// <summary>
        /// Prüft das Datenbankpasswort
        /// </summary>
        /// <param name="Password">Passwort</param>
        /// <param name="Path">Datenbankpfad</param>
        /// <returns>true wenn Passwort korrekt ist, ansonsten false</returns>
        bool CheckDBPasswort(string Password, string Path);
        /// <summary>
        /// List alle Infos der Datenbankinfo-Tabelle auf
        /// </summary>
        /// <param name="Password">Datenbankpasswort</param>
        /// <param name="Path">Pfad zur Datenbank</param>
        /// <exception cref="KeyNotFoundException">Ungültige Schlüssel/Werte gefunden</exception>
        /// <returns>Liste aller Datenbankinfos</returns>
        Publictypes.Database.DatabaseInfo GetDatabaseInfos(string Password, string Path);
        /// <summary>
        /// Schreibt einen Wert in Tabelle 'DBInfo'. Erstellt diesen neu falls der angefordete 'Key' nicht vorhanden ist.
        /// </summary>
        /// <param name="Password">Datenbankpasswort</param>
        /// <param name="Path">Pfad zur Datenbank</param>
        /// <param name="Key">Schlüsselwert</param>
        /// <param name="Value">Zu setzender Inhalt</param>
        /// <returns>true oder false ob das Ersetzen erfolgreich war</returns>
        /// <exception caption="CouldNotReplaceDatabasePropertyException">Datenearecord konnte nicht ersetzt werden</exception>
        bool WriteDatabaseInfoValue(string Password, string Path, string Key, string Value);
        /// <summary>
        /// Liest einen Infowert aus der 'DB_Info'-Tabelle
        /// </summary>
        /// <param name="ConnectionString">Eine gültige Verbindungszeichenfolge</param>
        /// <param name="Key">Schlüsselname</param>
        /// <param name="DefaultValue">Fehler? Rückgabewert</param>
        /// <returns>Rückgabewert</returns>
        string GetDatabaseInfoValue(string ConnectionString, string Key, string DefaultValue = "");
        /// <summary>
        /// Prüft ob ein Schlüssler in der Datebnakinfotabelle vorhanden ist
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Key">Schlüssel</param>
        /// <returns>true wenn vorhanden ansonsten false</returns>
        bool DatabaseInfoKeyExists(string ConnectionString, string Key);
        /// <summary>
        /// Schreibt einen Wert in Tabelle 'DBInfo'. Erstellt diesen neu falls der angefordete 'Key' nicht vorhanden ist.
        /// </summary>
        /// <param name="ConnectionString">Eine gültige Verbindungszeichenfolge</param>
        /// <param name="Key">Schlüsselwert</param>
        /// <param name="Value">Zu setzender Inhalt</param>
        /// <returns>true oder false ob das Ersetzen erfolgreich war</returns>
        /// <exception caption="CouldNotReplaceDatabasePropertyException">Datenearecord konnte nicht ersetzt werden</exception>
        bool WriteDatabaseInfoValue(string ConnectionString, string Key, string Value);
        /// <summary>
        /// Gibt eine Liste aller nötigen Tabellen zurück
        /// </summary>
        /// <param name="ConnectionString">Connection-String</param>
        /// <returns>Liste von Tabellen</returns>
        List<Publictypes.Database.Table> GetSpecialTables(string ConnectionString);
        /// <summary>
        /// Gibt alle in der Datenbank vorhandenen Tabellen zurück
        /// </summary>
        /// <param name="ConnectionString">Connection-String</param>
        /// <param name="SkipSystemTables">Systemtabellen überspringen (Standard: true)</param>
        /// <returns>Liste von Tabellen</returns>
        List<Publictypes.Database.Table> GetAllTables(string ConnectionString, bool SkipSystemTables = true);
    }
}
