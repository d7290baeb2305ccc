Imports System.IO
Imports Xunit

' The later VB generation of Finanzmanager (start Application.xaml) reads and writes the categories table through
' an ITable (here Finanzmanager.Database's SQLite table).
Public Class LaterGenerationTests
    <Fact>
    Public Sub StoresAndReadsCategories()
        Dim lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".db3")
        Dim lConnection = "Data Source=" & lPath & ";Version=3;Password="
        Call New Finanzmanager.Database.Database().CreateDatabase(lPath)
        Dim lTables As New Finanzmanager.Database.Table()
        Dim lTable As New Finanzmanager.Contracts.Publictypes.Database.Table With {.Name = "Kategorien"}
        lTable.Columns.Add(New Finanzmanager.Contracts.Publictypes.TableColumn With {.Name = "Name", .Typ = "TEXT"})
        lTable.Columns.Add(New Finanzmanager.Contracts.Publictypes.TableColumn With {.Name = "ParentID", .Typ = "INTEGER"})
        lTables.CreateTable(lConnection, lTable)
        Dim lCategories As New Finanzmanager.Controller.Database.Content.Categories(lTables)

        Assert.True(lCategories.InsertInto(lConnection, New Finanzmanager.Model.Category With {.Name = "Haus", .ParentID = -1}))
        Assert.True(lCategories.InsertInto(lConnection, New Finanzmanager.Model.Category With {.Name = "Strom", .ParentID = 1}))
        Assert.True(lCategories.Update(lConnection, New Finanzmanager.Model.Category With {.Name = "Wohnen", .ParentID = -1}, "ID=1"))

        Dim lRead = lCategories.GetAll(lConnection)
        Assert.Equal({"Wohnen", "Strom"}, lRead.Select(Function(c) c.Name).ToArray())
        ' A top category is stored without a parent and read back as -1; its child points at it.
        Assert.Equal({-1, 1}, lRead.Select(Function(c) c.ParentID).ToArray())
    End Sub
End Class
