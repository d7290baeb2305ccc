Imports System.IO
Imports System.Text
Imports Xunit

Public Class XmlOldTests
    ''' <summary>
    ''' Fixture with two tables: DBInfos is unprotected and has one default row, while Jahr has
    ''' SingleProtection set to True and no rows. The two schema-reader tests rely on this
    ''' difference.
    ''' </summary>
    Private Const cTables As String = "<Tables>" &
        "<Table Name=""DBInfos"" CreatePrimaryKey=""True"" PrimaryKey=""ID"" SingleProtection=""False"">" &
        "<Column Name=""Bezeichnung"" Typ=""TEXT"" /><Column Name=""Wert"" Typ=""TEXT"" />" &
        "<Rows><Row><Column Name=""Bezeichnung"" Typ=""String"" Value=""Version"" /><Column Name=""Wert"" Typ=""String"" Value=""4.0.0.0"" /></Row></Rows></Table>" &
        "<Table Name=""Jahr"" CreatePrimaryKey=""False"" PrimaryKey="""" SingleProtection=""True""><Column Name=""Monat"" Typ=""TEXT"" /></Table>" &
        "</Tables>"

    <Fact>
    Public Sub WritesAndReadsSettingsValues()
        ' A random temp file name gives each run a fresh path, so no earlier document can affect
        ' the result.
        Dim lFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        Dim lXml As Global.Contracts.Xml.IXml = New Global.Xml.XML
        ' The order is required: the document must exist before a node is added, and the node must
        ' exist before a value is stored under it.
        Assert.True(lXml.XMLDok_erstellen(lFile, "Finanzmanager"))
        Assert.True(lXml.Knoten_anlegen(lFile, "/Finanzmanager", "Settings"))
        Assert.True(lXml.XML_Wert_Speichern(lFile, "/Finanzmanager/Settings", "Language", "de-DE"))
        Assert.Equal("de-DE", lXml.XML_Wert_lesen(lFile, "/Finanzmanager/Settings", "Language"))
        Assert.True(lXml.Attribut_vorhanden(lFile, "/Finanzmanager/Settings", "Language"))
        Assert.True(lXml.Knoten_loeschen(lFile, "/Finanzmanager/Settings"))
        Assert.False(lXml.KnotenExists(lFile, "/Finanzmanager/Settings"))
    End Sub

    <Fact>
    Public Sub ReportsMissingNodesAndFilesWithoutThrowing()
        Dim lFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        Dim lXml As Global.Contracts.Xml.IXml = New Global.Xml.XML
        ' The file does not exist yet, so the read is expected to return the "ERROR" marker
        ' instead of throwing.
        Assert.Equal("ERROR", lXml.XML_Wert_lesen(lFile, "/Finanzmanager/Settings", "Language"))
        lXml.XMLDok_erstellen(lFile, "Finanzmanager")
        ' Once the document exists, a missing Settings node reads as an empty string. This
        ' separates a missing node from a missing file.
        Assert.Equal("", lXml.XML_Wert_lesen(lFile, "/Finanzmanager/Settings", "Language"))
        ' Writing under a parent node that does not exist is expected to return False.
        Assert.False(lXml.XML_Wert_Speichern(lFile, "/Finanzmanager/Settings", "Language", "de-DE"))
        Assert.False(lXml.Knoten_anlegen(lFile, "/Finanzmanager/Settings", "Database"))
    End Sub

    <Fact>
    Public Sub ReadsATableSchemaByNameWithItsDefaultRows()
        Using lStream As New MemoryStream(Encoding.UTF8.GetBytes(cTables))
            ' The lowercase "dbinfos" still finds the table, and the result keeps the casing
            ' "DBInfos" from the XML.
            Dim lTable = New Global.Xml.XmlTableReader().GetTableSchema(lStream, "dbinfos")
            Assert.Equal("DBInfos", lTable.Name)
            Assert.Equal({"Bezeichnung", "Wert"}, lTable.Spalten.Select(Function(c) c.Name))
            Dim lRow = Assert.Single(lTable.DefaultContent).RowContent
            Assert.Equal("4.0.0.0", lRow.Single(Function(c) c.ColumnName = "Wert").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAllTableSchemasExceptProtectedOnes()
        Using lStream As New MemoryStream(Encoding.UTF8.GetBytes(cTables))
            Dim lTables = New Global.Xml.XmlTableReader().GetAllTableSchema(lStream)
            ' Jahr is skipped because its SingleProtection is True, so only DBInfos remains.
            Assert.Equal("DBInfos", Assert.Single(lTables).Name)
        End Using
    End Sub
End Class
