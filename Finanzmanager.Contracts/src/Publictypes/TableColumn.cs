using Finanzmanager.Contracts.Database;

namespace Finanzmanager.Contracts.Publictypes
{
    /// <summary>
    /// Datenbankspalte
    /// </summary>
    public class TableColumn
    {
        /// <summary>
        /// Name der Spalte - defaul = string.Empty
        /// </summary>
        public string Name { get; set; } = string.Empty;
        /// <summary>
        /// Typ der Spalte (SQL-Datentyp) - defaul = string.Empty
        /// </summary>
        public string Typ { get; set; } = string.Empty;
    }
}
