using System;
using System.Collections.Generic;
using Finanzmanager.Contracts.Publictypes; // using für Schnittstelle FM.Contracts
using Finanzmanager.Contracts.Publictypes.Database;
using System.Data; // using für Schnittstelle FM.Contracts

namespace Finanzmanager.Contracts.Database
{
    /// <summary>
    /// Datenbankklasse für die Interaction mit den Tabellen der Datenbank
    /// </summary>
    public interface ITable : IDisposable
    {
        /// <summary>
        /// Erstellt eine neue Tabelle in der Datenbank
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob das Erstellen geklappt hat</returns>
        /// <exception cref="Finanzmanager.DbInteraction.Exceptions.TableExistsException">Tabelle existiert bereits</exception>
        bool CreateTable(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Löscht eine Tabelle
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob das löschen geklappt hat</returns>
        bool DeleteTable(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Liest eine Tabelle aus der Datenbank
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>DataSet of DataTable</returns>
        DataSet ReadTable(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Liest eine Tabelle aus der Datenbank
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Query">Daten-Query</param>
        /// <returns>DataSet of DataTable</returns>
        DataSet ReadTable(string ConnectionString, string Query);
        /// <summary>
        /// Fügt Werte einer Tabelle hinzu
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Values">DataTable-Wert (1 Zeile)</param>
        /// <returns>true oder false ob das hinzufügen geklappt hat</returns>
        /// <exception cref="Finanzmanager.DbInteraction.Exceptions.TableColumnMissMatchException">Tabelle und Wertenspalten sind nicht gleich</exception>
        bool InsertLine(string ConnectionString, Publictypes.Database.Table Table, DataTable Values);
        /// <summary>
        /// Fügt Werte einer Tabelle hinzu mit Rückgabewert des Primarykeys
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Values">DataTable-Wert (1 Zeile)</param>
        /// <param name="CreatedID">Primärschlüssel (ref)</param>
        /// <returns>true oder false ob das hinzufügen geklappt hat</returns>
        /// <exception cref="Finanzmanager.DbInteraction.Exceptions.TableColumnMissMatchException">Tabelle und Wertenspalten sind nicht gleich</exception>
        bool InsertLine(string ConnectionString, Publictypes.Database.Table Table, DataTable Values, ref int CreatedID);
        /// <summary>
        /// Aktualisiert die Tabelle
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Values">Wertesammlung für den Update</param>
        /// <returns>true oder false ob das Aktualisieren geklappt hat</returns>
        bool UpdateLine(string ConnectionString, Publictypes.Database.Table Table, List<UpdateValue> Values);
        /// <summary>
        /// Prüft ob eine Tabelle existiert
        /// </summary>
        /// <param name="ConnectionString">Eine gültige Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob die Tabelle vorhanden ist oder nicht</returns>
        bool TableExists(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Prüft ob eine Spalte vorhanden ist
        /// </summary>
        /// <param name="ConnectionString">Eine gültige Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob die Spalte vorhanden ist oder nicht</returns>
        bool ColumnExists(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Ändert den Datentyp einer Spalte
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Column">Spalte</param>
        /// <returns>true oder false ob das ändern geklappt hat</returns>
        bool ChangeColumnType(string ConnectionString, Publictypes.Database.Table Table, TableColumn Column);
        /// <summary>
        /// Ändert den Datentyp mehrerer Spalten
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Columns">Spalten</param>
        /// <returns>true oder false ob das ändern geklappt hat</returns>
        bool ChangeColumnType(string ConnectionString, Publictypes.Database.Table Table, List<TableColumn> Columns);
        /// <summary>
        /// Fügt Spalte zur Tabelle hinzu
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob das hinzufügen geklappt hat</returns>
        bool AddColumn(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Löscht Spalte von Tabelle
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <returns>true oder false ob das löschen geklappt hat</returns>
        bool DeleteColumn(string ConnectionString, Publictypes.Database.Table Table);
        /// <summary>
        /// Benennt eine Spalte um
        /// </summary>
        /// <param name="ConnectionString">Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="OldColumnname">Alter Spaltenname</param>
        /// <param name="NewColumnname">Neuer Spaltenname</param>
        /// <returns>true oder false ob das umbenennen so geklappt hat</returns>
        bool RenameColumn(string ConnectionString, Publictypes.Database.Table Table, string OldColumnname, string NewColumnname);
        /// <summary>
        /// Löscht eine Zeile
        /// </summary>
        /// <param name="ConnectionString">Eine gültige Verbindungszeichenfolge</param>
        /// <param name="Table">Tabelle</param>
        /// <param name="Where">Where-Klausel</param>
        /// <returns>true wenn die Zeile gelöscht wurde ansosnten false</returns>
        bool DeleteLine(string ConnectionString, Publictypes.Database.Table Table, string Where);
    }
}
