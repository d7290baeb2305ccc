using Finanzmanager.Contracts.Publictypes.Xml;
using System.Collections.Generic;
using System.IO;

namespace Finanzmanager.Contracts.Xml
{
    /// <summary>
    /// XmlTableReaderschnittstelle
    /// </summary>
    public interface IXmlTableReader
    {
        /// <summary>
        /// Gibt eine Tabelle aus einem XML-Dokument zurück 
        /// </summary>
        /// <param name="Document">Dokumentenpfad</param>
        /// <param name="Table">Tabellenname</param>
        /// <returns>Tabelle</returns>
        XmlTable GetTableSchema(string Document, string Table);
        /// <summary>
        /// Gibt eine Tabelle aus einem XML-Dokument zurück 
        /// </summary>
        /// <param name="Document">XML-Stream</param>
        /// <param name="Table">Tabellenname</param>
        /// <returns>Tabelle</returns>
        XmlTable GetTableSchema(Stream Document, string Table);
        /// <summary>
        /// Gibt alle Definierbaren Tabellen zurück
        /// </summary>
        /// <param name="Document">XML-Stream</param>
        /// <returns>Liste von Tabellen</returns>
        List<XmlTable> GetAllTableSchema(Stream Document);
        /// <summary>
        /// Gibt alle Definierbaren Tabellen zurück
        /// </summary>
        /// <param name="Document">XML-Dokumentenpfad</param>
        /// <returns>Liste von Tabellen</returns>
        List<XmlTable> GetAllTableSchema(string Document);
    }
}
