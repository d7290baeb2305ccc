Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.Contracts.Publictypes
Imports Xunit

Public Class CheckerTests
    ' A database with the year table 2019 and the table Notes, each with the given values in column Monat.
    Private Shared Function NewDatabase(YearMonths As String(), NoteMonths As String()) As String
        Dim lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".db3")
        Dim lConnection = "Data Source=" & lPath & ";Version=3;Password="
        Call New Finanzmanager.Database.Database().CreateDatabase(lPath)
        For Each lEntry In {("[2019]", YearMonths), ("Notes", NoteMonths)}
            Dim lTable As New Finanzmanager.Contracts.Publictypes.Database.Table With {.Name = lEntry.Item1}
            lTable.Columns.Add(New TableColumn With {.Name = "Monat", .Typ = "TEXT"})
            Dim lValues As New DataTable()
            lValues.Columns.Add("Monat")
            For Each lMonth In lEntry.Item2
                lValues.Rows.Add(lMonth)
            Next
            Dim lTables As New Finanzmanager.Database.Table()
            lTables.CreateTable(lConnection, lTable)
            lTables.InsertLine(lConnection, lTable, lValues)
        Next
        Return lConnection
    End Function

    Private Shared Function Months(Connection As String, Table As String) As String()
        Dim lData = New Finanzmanager.Database.Table().ReadTable(Connection, "Select Monat From " & Table & " Order By ID")
        Return lData.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Monat").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub LeavesSoundDatabaseAsItIs()
        Dim lConnection = NewDatabase({"3", "12"}, {"3"})
        Dim lChecker As IDatabaseChecker = New Finanzmanager.DSC.CheckDB()

        Assert.True(lChecker.CheckDatabase(lConnection))

        Assert.Equal({"3", "12"}, Months(lConnection, "[2019]"))
    End Sub

    <Fact>
    Public Sub TurnsMonthNamesOfYearTablesIntoNumbers()
        Dim lCulture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Dim lConnection = NewDatabase({"Mar", "5", "Dec"}, {"Mar"})
            Dim lChecker As IDatabaseChecker = New Finanzmanager.DSC.CheckDB()

            Assert.True(lChecker.CheckDatabase(lConnection))

            Assert.Equal({"3", "5", "12"}, Months(lConnection, "[2019]"))
            Assert.Equal({"Mar"}, Months(lConnection, "Notes"))
        Finally
            Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Sub
End Class
