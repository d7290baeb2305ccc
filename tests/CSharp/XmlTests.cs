/*
 * Tests the XML helpers against files in the temp folder: path-based node and attribute access
 * through IXml, the language file reader, and the table schema reader. Each test builds its input
 * file inline, so the expected values in the assertions can be read straight from the XML strings.
 */
using System.IO;
using System.Linq;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Xml;
using Xunit;

namespace Finanzmanager.Tests
{
    public class XmlTests
    {
        /// <summary>
        /// With no content, only a path is returned, so CreateDocument has to create the file
        /// itself.
        /// </summary>
        private static string NewFile(string Content = null)
        {
            string lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");
            if (Content != null) { File.WriteAllText(lPath, Content); }
            return lPath;
        }

        [Fact]
        public void WritesAndReadsSettingsValues()
        {
            IXml lXml = new XML();
            string lFile = NewFile();

            // The document and its nodes must exist before WriteValue can set an attribute, since
            // writing to a missing node fails.
            Assert.True(lXml.CreateDocument(lFile, "Finanzmanager"));
            Assert.True(lXml.CreateNode(lFile, "Finanzmanager", "Settings"));
            Assert.True(lXml.WriteValue(lFile, "Finanzmanager/Settings", "Language", "de-DE"));

            Assert.True(lXml.NodeExists(lFile, "Finanzmanager/Settings"));
            Assert.True(lXml.AttributeExists(lFile, "Finanzmanager/Settings", "Language"));
            Assert.Equal("de-DE", lXml.ReadValue(lFile, "Finanzmanager/Settings", "Language"));
            // A missing node gives an empty string, while a file that cannot be parsed gives
            // "ERROR" instead.
            Assert.Equal("", lXml.ReadValue(lFile, "Finanzmanager/Missing", "Language"));
            Assert.False(lXml.WriteValue(lFile, "Finanzmanager/Missing", "Language", "x"));

            Assert.True(lXml.DeleteNode(lFile, "Finanzmanager/Settings"));
            Assert.False(lXml.NodeExists(lFile, "Finanzmanager/Settings"));
            Assert.Equal("ERROR", lXml.ReadValue(NewFile("no xml"), "a", "b"));
        }

        [Fact]
        public void ReadsLanguageFile()
        {
            string lFile = NewFile(
                "<language><Contains><Language Value=\"de-DE\"/><Language Value=\"en-US\"/></Contains>" +
                "<Region Name=\"MainWindow\"><Title><de-DE>Finanzen</de-DE><en-US>Finances</en-US></Title></Region></language>");
            using (IXmlLanguageReader lReader = new XmlLanguageReader { SourceFile = lFile })
            {
                // The languages come back in document order, taken from the Value attributes.
                Assert.Equal(new[] { "de-DE", "en-US" }, lReader.GetContainingLanguages());
                // "EN-us" finds the en-US text, so the language lookup ignores case; results are
                // keyed by region name, then by element name.
                Assert.Equal("Finances", lReader.GetTranslatedDictionaryFromXML("EN-us")["MainWindow"]["Title"]);
                // Assert.Throws requires exactly System.Exception for a file lacking the language
                // structure.
                Assert.Throws<System.Exception>(() => new XmlLanguageReader { SourceFile = NewFile("<other/>") }.GetTranslatedDictionaryFromXML("de-DE"));
            }
        }

        [Fact]
        public void ReadsTableSchemasAndLeavesOutProtectedTables()
        {
            string lFile = NewFile(
                "<Tables><Table Name=\"Tags\" CreatePrimaryKey=\"true\" PrimaryKey=\"ID\" SingleProtection=\"false\">" +
                "<Column Name=\"Name\" Typ=\"TEXT\"/><Rows><Row><Column Name=\"Name\" Typ=\"TEXT\" Value=\"Urlaub\"/></Row></Rows></Table>" +
                "<Table Name=\"Years\" CreatePrimaryKey=\"false\" PrimaryKey=\"\" SingleProtection=\"true\"/></Tables>");
            IXmlTableReader lReader = new XmlTableReader();

            // Years is marked SingleProtection="true", so only Tags may be returned by the full
            // read.
            var lAll = lReader.GetAllTableSchema(lFile);
            Assert.Equal("Tags", lAll.Single().Name);
            Assert.Equal("TEXT", lAll[0].Columns.Single().Typ);
            Assert.Equal("Urlaub", lAll[0].DefaultContent.Single().RowContent.Single().Value);
            // Looking up "years" still returns Years, so the name match ignores case and the
            // single lookup does not leave out protected tables.
            Assert.Equal("Years", lReader.GetTableSchema(lFile, "years").Name);
        }
    }
}
