Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Finanzmanager.Import.Importer
Imports Xunit

Public Class ImportTests
    ' The files are read in a German culture, as the program is used; MT940 carries German amounts ("12,50").
    Private Shared Function Parse(Parser As Func(Of String, DataTable, DataTable), File As String, Optional Culture As String = "de-DE") As DataTable
        ' The caller's culture is saved and restored in Finally, so a failing parser or assertion
        ' cannot leave another culture on the thread.
        Dim lCulture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(Culture)
        Try
            Dim lTable As New DataTable()
            ' These are the typed columns the parsers fill. Betrag is Decimal, so expected amounts
            ' compare as Decimal.
            For Each lColumn In {("ID", GetType(Integer)), ("Verwendungszweck", GetType(String)), ("Datum", GetType(DateTime)),
                                 ("Art", GetType(String)), ("Betrag", GetType(Decimal)), ("Notiz", GetType(String)), ("Status", GetType(String))}
                lTable.Columns.Add(lColumn.Item1, lColumn.Item2)
            Next
            Return Parser(File, lTable)
        Finally
            Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Function

    Private Shared Function MT940(File As String) As DataTable
        ' The lambda checks that ParseFile returned True and hands back the same table, which the
        ' parser filled in place.
        Return Parse(Function(lFile, lTable)
                         Assert.True(New MT940().ParseFile(lFile, lTable))
                         Return lTable
                     End Function, File)
    End Function

    Private Shared Function PList(File As String, Optional Culture As String = "de-DE") As DataTable
        Return Parse(Function(lFile, lTable)
                         Assert.True(New PList().ParseFile(lFile, lTable))
                         Return lTable
                     End Function, File, Culture)
    End Function

    ''' <summary>
    ''' The compiler fills Source with this source file's path, so Data files are found next to the
    ''' test source and not in the build output.
    ''' </summary>
    Private Shared Function DataFile(Name As String, <CallerFilePath> Optional Source As String = "") As String
        Return Path.Combine(Path.GetDirectoryName(Source), "Data", Name)
    End Function

    Private Shared Function Row(Table As DataTable, Index As Integer, ParamArray Columns As String()) As Object()
        ' Values come back boxed and in the order the columns are named, ready to compare with an
        ' Object array.
        Return Columns.Select(Function(lColumn) Table.Rows(Index)(lColumn)).ToArray()
    End Function

    <Fact>
    Public Sub ParsesMT940Statement()
        Dim lTable = MT940(DataFile("Statement.sta"))
        Assert.Equal(2, lTable.Rows.Count)
        ' A debit is expected with a positive Betrag and Art "Ausgabe". The purpose text lands in
        ' Notiz and the payee in Verwendungszweck. A booking that parses leaves Status empty.
        Assert.Equal({1, New DateTime(2012, 3, 5), "Ausgabe", 12.5D, "Miete Maerz Wohnung 3", "Hausverwaltung Meier GmbH", ""},
                     Row(lTable, 0, "ID", "Datum", "Art", "Betrag", "Notiz", "Verwendungszweck", "Status"))
        Assert.Equal({2, New DateTime(2012, 3, 10), "Einnahmen", 500.5D, "Gehalt Maerz", "Arbeitgeber AG", ""},
                     Row(lTable, 1, "ID", "Datum", "Art", "Betrag", "Notiz", "Verwendungszweck", "Status"))
    End Sub

    <Fact>
    Public Sub MarksMT940BookingsThatDoNotParse()
        Dim lFile = Path.GetTempFileName()
        ' The :61: line has X where the MT940 debit/credit mark belongs. The test expects that
        ' booking flagged "Fehler", with "Error" texts and amount 0.
        File.WriteAllLines(lFile, {":20:STARTUMS", ":61:1203150315X5,00NTRF", ":86:?20Text ohne Ende", ":62F:C120315EUR0,00"})
        Dim lTable = MT940(lFile)
        Assert.Equal({"Fehler", "Error", 0D, "Error"}, Row(lTable, 0, "Status", "Art", "Betrag", "Notiz"))
    End Sub

    <Fact>
    Public Sub MarksMT940ReversalsButNotReferencesHoldingTheirLetters()
        Dim lFile = Path.GetTempFileName()
        ' The first booking is a plain debit whose reference CARD contains the letters R and D.
        ' The second carries the RD reversal mark and must be flagged as an error.
        File.WriteAllLines(lFile, {":20:STARTUMS", ":61:1203150315DR20,00NMSCCARD 4711", ":86:?20Kartenzahlung?30X",
                                   ":61:1203160316RD5,00NTRFNONREF", ":86:?20Storno?30X", ":62F:C120316EUR0,00"})
        Dim lTable = MT940(lFile)
        Assert.Equal({"", "Ausgabe", 20D}, Row(lTable, 0, "Status", "Art", "Betrag"))
        Assert.Equal({"Fehler", "Error", 0D}, Row(lTable, 1, "Status", "Art", "Betrag"))
    End Sub

    <Fact>
    Public Sub ParsesPListAccounts()
        Dim lTable = PList(DataFile("Accounts.plist"))
        ' Only the account with transactions; the amount's sign gives the kind.
        Assert.Equal(2, lTable.Rows.Count)
        Assert.Equal({"Hausverwaltung", "Wohnen", New DateTime(2012, 3, 5), "Ausgabe", 12.5D, "Miete Maerz"},
                     Row(lTable, 0, "Verwendungszweck", "Kategorie", "Datum", "Art", "Betrag", "Notiz"))
        ' The second account entry is positive, so it is expected as income.
        Assert.Equal({"Einnahmen", 500.5D}, Row(lTable, 1, "Art", "Betrag"))
    End Sub

    <Fact>
    Public Sub ReadsPListAmountsWithAPointInAnyCulture()
        ' In English the comma is the group separator, so "-12,50" would read as -1250.
        Dim lTable = PList(DataFile("Accounts.plist"), "en-US")
        ' Both amounts read back positive in en-US as well. Their sign shows only in Art.
        Assert.Equal({12.5D, 500.5D}, lTable.Rows.Cast(Of DataRow)().Select(Function(lRow) lRow("Betrag")).ToArray())
    End Sub
End Class
