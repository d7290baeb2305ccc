/*
 * Declares building the list of root MainMenuItem nodes from XML given either as a Stream or as a
 * string.
 */
using System.Collections.Generic;
using System.IO;
using Contracts.Publictypes;

namespace Contracts.Xml {
    public interface IXmlMenuReader {
        List<MainMenuItem> GetMenuStructure( Stream XmlFile );

        List<MainMenuItem> GetMenuStructure( string XmlFile );
    }
}
