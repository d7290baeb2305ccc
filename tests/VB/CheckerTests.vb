Imports System.IO
Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.Contracts.Publictypes
Imports Xunit

Public Class CheckerTests
    ' A database with the table Notes, holding the given values in column Monat.
    Private Shared Function NewDatabase(NoteMonths As String()) As String
        ' Each call gets its own random file in the temp folder, so no two tests ever share a
        ' database.
        Dim lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".db3")
        ' The SQLite connection string names the new file with an empty password, and every later
        ' call in this class goes through it.
        Dim lConnection = "Data Source=" & lPath & ";Version=3;Password="
        ' The target of Call is a new object that is never assigned. The database file must exist
        ' before CreateTable can add Notes to it.
        Call New Finanzmanager.Database.Database().CreateDatabase(lPath)
        Dim lTable As New Finanzmanager.Contracts.Publictypes.Database.Table With {.Name = "Notes"}
        lTable.Columns.Add(New TableColumn With {.Name = "Monat", .Typ = "TEXT"})
        Dim lValues As New DataTable()
        lValues.Columns.Add("Monat")
        For Each lMonth In NoteMonths
            lValues.Rows.Add(lMonth)
        Next
        Dim lTables As New Finanzmanager.Database.Table()
        lTables.CreateTable(lConnection, lTable)
        ' All rows of lValues are inserted in one call, in the order NoteMonths gave them.
        lTables.InsertLine(lConnection, lTable, lValues)
        Return lConnection
    End Function

    Private Shared Function Months(Connection As String, Table As String) As String()
        ' Ordering by ID gives a fixed row order, so the arrays in the tests can be compared
        ' position by position.
        Dim lData = New Finanzmanager.Database.Table().ReadTable(Connection, "Select Monat From " & Table & " Order By ID")
        Return lData.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Monat").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub LeavesSoundDatabaseAsItIs()
        ' One month is stored as text and one as a number. The checker has to accept both.
        Dim lConnection = NewDatabase({"Mar", "12"})
        Dim lChecker As IDatabaseChecker = New Finanzmanager.DSC.CheckDB()

        Assert.True(lChecker.CheckDatabase(lConnection))

        ' Reading the rows back proves CheckDatabase left the values unchanged, not just that it
        ' returned True.
        Assert.Equal({"Mar", "12"}, Months(lConnection, "Notes"))
    End Sub
End Class
