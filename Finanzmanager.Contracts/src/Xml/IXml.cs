using System.Xml;

namespace Finanzmanager.Contracts.Xml
{
    /// <summary>
    /// XmlSchnittstelle
    /// </summary>
    public interface IXml
    {
        /// <summary>
        /// Erstellt XML Dokument
        /// </summary>
        /// <param name="Document">Dokument</param>
        /// <param name="Root">Rootname</param>
        /// <returns>true/false</returns>
        bool CreateDocument(string Document, string Root);
        /// <summary>
        /// Liest ein Wert aus einem XML-Dokument
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="XPath">XPath im Dokument</param>
        /// <param name="Name">Name (wenn nicht gegeben dann Node.InnerText)</param>
        /// <returns>XML-Value</returns>
        string ReadValue(string Document, string XPath, string Name);
        /// <summary>
        /// Schreibt ein Wert in ein XML-Dokument
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="XPath">XPath im Dokument</param>
        /// <param name="Name">Name (wenn nicht gegeben dann Node.InnerText)</param>
        /// <param name="Value">Value</param>
        /// <returns>true/false</returns>
        bool WriteValue(string Document, string XPath, string Name, string Value);
        /// <summary>
        /// Prüft ob ein Knoten vorhanden ist
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="XPath">XPath im Dokument</param>
        /// <returns>true/false</returns>
        bool NodeExists(string Document, string XPath);
        /// <summary>
        /// Fügt ein weiteren Knoten hinzu
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="XPath">XPath im Dokument</param>
        /// <param name="Name">Name</param>
        /// <returns>true/false</returns>
        bool CreateNode(string Document, string XPath, string Name);
        /// <summary>
        /// Löscht ein Knoten
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="Parent">Knoten-XPath-Name</param>
        /// <returns>true/false</returns>
        bool DeleteNode(string Document, string Parent);
        /// <summary>
        /// Prüft ob ein Attribut bereits im Dokument existiert
        /// </summary>
        /// <param name="Document">Dokument (muss existieren)</param>
        /// <param name="XPath">XPath im Dokument</param>
        /// <param name="Name">Name des Attributs (ohne @)(z.B.: Name)</param>
        /// <returns>true/false</returns>
        bool AttributeExists(string Document, string XPath, string Name);
    }
}
