using System;
using System.Collections.Generic;

namespace Finanzmanager.Contracts.Xml
{
    /// <summary>
    /// Sprachreaderschnittstelle
    /// </summary>
    public interface IXmlLanguageReader : IDisposable
    {
        /// <summary>
        /// Falls Sprachabruf fehlschlägt
        /// </summary>
        string DefaultLanguage { get; }
        /// <summary>
        /// Willd aufgerufen falls Sprachabruf abgeschlossen ist
        /// </summary>
        event EventHandler ReadCompleted;
        /// <summary>
        /// Falls andere Quelle für Language-XML benötigt wird
        /// </summary>
        string SourceFile { get; set; }
        /// <summary>
        /// Ließt Sprache auf Basis der angegebenen XML-Datei aus
        /// </summary>
        /// <param name="language">Sprache</param>
        /// <returns>Wörterbuch</returns>
        Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML(string language);
        /// <summary>
        /// Ließt Sprache auf Basis der angegebenen XML-Datei aus (Standardsprache wird verwendet)
        /// </summary>
        /// <returns>Wörterbuch</returns>
        Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML();
        /// <summary>
        /// Gibt Namen enthaltender Sprachen zurück
        /// </summary>
        /// <returns>Liste(string)</returns>
        List<string> GetContainingLanguages();
    }
}
