using System.Collections.Generic;
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Publictypes;

namespace Finanzmanager.Contracts.Publictypes.Xml
{
    /// <summary>
    /// XML-Schema Klasse für Kompharationslogik
    /// </summary>
    public class XmlTable
    {
        /// <summary>
        /// Name - default = string.Empty
        /// </summary>
        public string Name { get; set; } = string.Empty;
        /// <summary>
        /// PrimaryKeyName - default = "ID"
        /// </summary>
        public string PrimaryKey { get; set; } = "ID";
        /// <summary>
        /// Soll der PrimaryKey erstellt werden? - default = true
        /// </summary>
        public bool CreatePrimaryKey { get; set; } = true;
        /// <summary>
        /// Liste der zu prüfenden Columns des Schemas - default = neue Instanz
        /// </summary>
        public List<TableColumn> Columns { get; set; } = new List<TableColumn>();
        /// <summary>
        /// Standartinhalte - default = neue Instanz
        /// </summary>
        public List<TableRowContent> DefaultContent { get; set; } = new List<TableRowContent>();
    }
}
