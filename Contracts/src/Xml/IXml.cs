namespace Contracts.Xml {
    /// <summary>
    /// Reads and writes single values in XML files. Each method takes the file name and an XPath to
    /// the node.
    /// </summary>
    public interface IXml {
        /// <summary>
        /// Diese Methode erstellt eine neue Xml Datei
        /// </summary> 
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="NameWurzelElement">Name des Wurzellelements</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool XMLDok_erstellen( string Document, string NameWurzelElement );

        /// <summary>
        /// Diese Methode gibt einen String Wert der XML Datei aus
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="XPath">Der Pfad zum Knoten in Xml Syntax als Zeichenfolge</param>
        /// <param name="Bezeichnung">Der Name des Knoten der abgefragt werden soll</param>
        /// <returns>Wert des gesuchtens Knoten als String</returns>
        string XML_Wert_lesen( string Document, string XPath, string Bezeichnung );

        /// <summary>
        /// Diese Methode speichert einen Wert in der Xml Datei
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="XPath">Der Pfad zum Knoten in Xml Syntax als Zeichenfolge</param>
        /// <param name="Bezeichnung">Der Name des Knoten der verändert werden soll</param>
        /// <param name="Wert">Der neue Wert des Knotten als String</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool XML_Wert_Speichern( string Document, string XPath, string Bezeichnung, string Wert );

        /// <summary>
        /// Diese Methode prüft ob ein Knoten in der Xml Datei existiert
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="KnotenXPath">Der Pfad zum Knoten in Xml Syntax als Zeichenfolge</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool KnotenExists( string Document, string KnotenXPath );

        /// <summary>
        /// Diese Methode erstellt einen Knoten in der Xml Datei
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="KnotenXPath">Der Pfad zum Knoten in Xml Syntax als Zeichenfolge</param>
        /// <param name="Knoten">Name des Knoten</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool Knoten_anlegen( string Document, string KnotenXPath, string Knoten );

        /// <summary>
        /// Diese Methode löscht der Xml Datei
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="Parent">Der Pfad zum Knoten in Xml Syntax als Zeichenfolge</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool Knoten_loeschen( string Document, string Parent );

        /// <summary>
        /// Diese Methode prüft ob das Atribut in der Xml Datei vorhanden sit
        /// </summary>
        /// <param name="Document">Der Dateiname der Datei als String</param>
        /// <param name="XPath">Der Pfad zum Attribut in Xml Syntax als Zeichenfolge</param>
        /// <param name="Bezeichnung">Der Name des Attribut welches überprüft werden soll</param>
        /// <returns>Erfolgsanzeige als Boolean</returns>
        bool Attribut_vorhanden( string Document, string XPath, string Bezeichnung );
    }
}
