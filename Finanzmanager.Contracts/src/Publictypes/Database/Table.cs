using System.Collections.Generic;
using Finanzmanager.Contracts.Publictypes; // using für Schnittstelle FM.Contracts

namespace Finanzmanager.Contracts.Publictypes.Database
{
    /// <summary>
    /// Datenbanktabelle
    /// </summary>
    public class Table
    {
        /// <summary>
        /// Tabellenname - default = string.Empty
        /// </summary>
        public string Name { get; set; } = string.Empty;
        /// <summary>
        /// Tabelle verwendet Primärschlüssel - default = ID
        /// </summary>
        public string PrimaryKey { get; set; } = "ID";
        /// <summary>
        /// Soll der PrimaryKey erstellt werden - default = true
        /// </summary>
        public bool CreatePrimaryKey { get; set; } = true;
        /// <summary>
        /// Spalten-Schema - default = neue Instanz
        /// </summary>
        public List<TableColumn> Columns { get; set; } = new List<TableColumn>();
        /// <summary>
        /// Standartinhalte - default = neue Instanz
        /// </summary>
        public List<TableRowContent> DefaultContent { get; set; } = new List<TableRowContent>();
    }
}
