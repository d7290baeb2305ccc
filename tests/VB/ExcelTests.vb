Imports System.IO
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Finanzmanager.Contracts.Export
Imports Xunit

Public Class ExcelTests
    ' One year with two months, as ExportToExcel hands them over: year -> month -> bookings.
    Private Shared Function Values() As Dictionary(Of String, Dictionary(Of String, Object))
        ' Keys are month names. Each value is a DataTable held as Object, in the shape the
        ' exporter expects.
        Dim lMonths As New Dictionary(Of String, Object)
        ' Each tuple is (name, month number, row count), so January gets two rows and February
        ' one.
        For Each lMonth In {("Januar", 1, 2), ("Februar", 2, 1)}
            Dim lTable As New DataTable()
            lTable.Columns.Add("ID", GetType(Integer))
            lTable.Columns.Add("Datum", GetType(DateTime))
            lTable.Columns.Add("Betrag", GetType(Decimal))
            lTable.Columns.Add("Verwendungszweck", GetType(String))
            For i = 1 To lMonth.Item3
                ' Day and amount both grow with i. January's second row is dated the 2nd and holds
                ' -12.5 * 2 = -25.
                lTable.Rows.Add(i, New DateTime(2012, lMonth.Item2, i), -12.5D * i, lMonth.Item1 & " " & i)
            Next
            lMonths.Add(lMonth.Item1, lTable)
        Next
        ' There is only one year key, so the export should yield a single sheet or year file named
        ' 2012.
        Return New Dictionary(Of String, Dictionary(Of String, Object)) From {{"2012", lMonths}}
    End Function

    ' Exports Values() to a new file with the extension and returns its path and the raised events.
    Private Shared Function Export(Extension As String, ByRef Events As List(Of String), Optional CSVForEachYear As Boolean = True) As String
        ' The random subfolder starts empty, so WritesNothingForAnUnknownExtension can count files
        ' in it. Path.Combine only builds the path and does not create it.
        Dim lFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "Konten" & Extension)
        Directory.CreateDirectory(Path.GetDirectoryName(lFile))
        Dim lEvents As New List(Of String)
        Dim lExcel As IExcel = New Finanzmanager.Excel.Converter.Main()
        ' Handlers record events in the order they are raised: one "month" per month, then "ok".
        AddHandler lExcel.CreationSuccessful, Sub() lEvents.Add("ok")
        AddHandler lExcel.CreationFailed, Sub() lEvents.Add("failed")
        AddHandler lExcel.MonthCreationSuccessful, Sub() lEvents.Add("month")
        ' The call must return True even for ".txt", because WritesNothingForAnUnknownExtension
        ' also goes through here.
        Assert.True(lExcel.ExportDataTable2Excel(lFile, Values(), CSVForEachYear))
        ' Events is set only after the export, so each call hands back a fresh list.
        Events = lEvents
        Return lFile
    End Function

    <Fact>
    Public Sub ExportsXlsxWithOneSheetPerYear()
        Dim lEvents As List(Of String) = Nothing
        ' Using closes the workbook before the event list is checked.
        Using lBook As New XLWorkbook(Export(".xlsx", lEvents))
            Dim lSheet = lBook.Worksheet("2012")
            ' Header and values without ID; a blank row after January's two rows.
            Assert.Equal("Datum", lSheet.Cell(1, 2).GetString())
            Assert.True(lSheet.Cell(2, 1).IsEmpty())
            ' January fills rows 2 and 3, so row 3 holds day 2 with -25.
            Assert.Equal(New DateTime(2012, 1, 2), lSheet.Cell(3, 2).GetDateTime())
            Assert.Equal(-25D, lSheet.Cell(3, 3).GetValue(Of Decimal)())
            ' The blank row 4 separates the months, which puts February's first row on row 5.
            Assert.True(lSheet.Cell(4, 4).IsEmpty())
            Assert.Equal("Februar 1", lSheet.Cell(5, 4).GetString())
        End Using
        Assert.Equal({"month", "month", "ok"}, lEvents)
    End Sub

    <Fact>
    Public Sub ExportsSpreadsheetXmlWithMonthCaptions()
        Dim lEvents As List(Of String) = Nothing
        ' SpreadsheetML puts elements and attributes in this namespace, so every lookup below must
        ' be qualified with it.
        Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        Dim lSheet = XDocument.Load(Export(".xml", lEvents)).Root.Elements(ss + "Worksheet").Single()
        Assert.Equal("2012", lSheet.Attribute(ss + "Name").Value)
        ' Rows are keyed by their ss:Index, and a row without one is taken as "1", the header.
        ' ToDictionary throws on a duplicate key, so only one row may lack Index.
        Dim lRows = lSheet.Element(ss + "Table").Elements(ss + "Row").ToDictionary(
            Function(lRow) If(lRow.Attribute(ss + "Index")?.Value, "1"),
            Function(lRow) lRow.Descendants(ss + "Data").Select(Function(lData) lData.Value).ToArray())
        Assert.Equal({"Datum", "Betrag", "Verwendungszweck"}, lRows("1"))
        Assert.Equal({"Januar"}, lRows("3"))
        ' SpreadsheetML writes the date and decimal in a fixed format with a point. The CSV test
        ' instead builds its expected values from the current culture.
        Assert.Equal({"2012-01-02T00:00:00.0000", "-25.0", "Januar 2"}, lRows("6"))
        Assert.Equal({"Februar"}, lRows("8"))
        Assert.Equal({"2012-02-01T00:00:00.0000", "-12.5", "Februar 1"}, lRows("10"))
        Assert.Equal({"month", "month", "ok"}, lEvents)
    End Sub

    <Fact>
    Public Sub ExportsCsvInOneFileOrOneFilePerYear()
        Dim lEvents As List(Of String) = Nothing
        ' The expected line is built with ToString in the running culture, so it matches whatever
        ' culture the CSV writer uses.
        Dim lJanuary = New DateTime(2012, 1, 2).ToString() & ";" & (-25.0D).ToString() & ";Januar 2"
        ' With CSVForEachYear False, everything goes into the one file at the requested path.
        Dim lOneFile = File.ReadAllLines(Export(".csv", lEvents, False), Text.Encoding.Default)
        ' The year and month captions sit in the second field, after an empty first one.
        Assert.Equal({"Datum;Betrag;Verwendungszweck", "", ";2012", "", ";Januar"}, lOneFile.Take(5))
        Assert.Equal(lJanuary, lOneFile(6))
        Assert.Equal({"", ";Februar"}, lOneFile.Skip(7).Take(2))

        ' lEvents is replaced by a new list here, so the final event check covers only this second
        ' export.
        Dim lPerYear = Export(".csv", lEvents)
        ' In per-year mode the requested path is never written. Each year gets its own file with a
        ' _year suffix.
        Assert.False(File.Exists(lPerYear))
        Dim lYearFile = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(lPerYear), "Konten_2012.csv"), Text.Encoding.Default)
        ' A year file has no year caption line, so January starts right after the first blank
        ' line.
        Assert.Equal({"Datum;Betrag;Verwendungszweck", "", ";Januar"}, lYearFile.Take(3))
        Assert.Equal(lJanuary, lYearFile(4))
        Assert.Equal({"month", "month", "ok"}, lEvents)
    End Sub

    <Fact>
    Public Sub WritesNothingForAnUnknownExtension()
        Dim lEvents As List(Of String) = Nothing
        Dim lFile = Export(".txt", lEvents)
        ' Export has already asserted True, yet the folder must stay empty and no event may be
        ' raised.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(lFile)))
        Assert.Empty(lEvents)
    End Sub
End Class
