/*
 * Exercises the database layer directly, without the container, with each test working on its own
 * new temp file. The tests cover password handling, creating and altering a table with row
 * inserts, updates and deletes, and compaction. The Database and Table objects are disposed
 * through using blocks where a test keeps them.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using Finanzmanager.Contracts.Publictypes;
using Finanzmanager.Contracts.Publictypes.Database;
using Xunit;

namespace Finanzmanager.Tests
{
    public class DatabaseTests
    {
        /// <summary>
        /// A new random file name in the temp folder on each call, so tests never share a database.
        /// </summary>
        private static string NewPath() => Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".db3");

        [Fact]
        public void CreatesDatabaseChecksAndChangesPassword()
        {
            string lPath = NewPath();
            using (var lDatabase = new Finanzmanager.Database.Database())
            {
                Assert.True(lDatabase.CreateDatabase(lPath, "secret"));
                // A database created with a password must report that it has one.
                Assert.True(lDatabase.hasDatabasePassword(lPath));
                Assert.True(lDatabase.CheckDBPasswort("secret", lPath));
                // A wrong password is answered with false, not an exception.
                Assert.False(lDatabase.CheckDBPasswort("wrong", lPath));

                // After the change, only the new password opens the file.
                Assert.True(lDatabase.ChangePassword("secret", "other", lPath));
                Assert.False(lDatabase.CheckDBPasswort("secret", lPath));
                Assert.True(lDatabase.CheckDBPasswort("other", lPath));
            }
        }

        [Fact]
        public void CreatesAltersAndEditsTable()
        {
            string lPath = NewPath();
            string lConnection = $"Data Source={lPath};Version=3;Password=";
            new Finanzmanager.Database.Database().CreateDatabase(lPath);
            // The table declares only a Name column. The returned ID 1 and the 'ID = 1' conditions
            // below rely on CreateTable adding an ID column.
            var lTable = new Table
            {
                Name = "Tags",
                Columns = new List<TableColumn> { new TableColumn { Name = "Name", Typ = "TEXT" } }
            };
            using (var lTables = new Finanzmanager.Database.Table())
            {
                Assert.True(lTables.CreateTable(lConnection, lTable));
                Assert.True(lTables.TableExists(lConnection, lTable));

                var lValues = new DataTable();
                lValues.Columns.Add("Name");
                lValues.Rows.Add("Urlaub");
                int lID = 0;
                // The ref overload writes back the new row's ID, and the first row of a fresh
                // table gets 1.
                Assert.True(lTables.InsertLine(lConnection, lTable, lValues, ref lID));
                Assert.Equal(1, lID);

                // An UpdateValue pairs a raw WHERE text with the column changes applied to the
                // matching rows.
                var lUpdate = new UpdateValue { Where = "ID = 1" };
                lUpdate.Content.Add(new UpdateValue.Value { Column = "Name", NewValue = "Reise" });
                Assert.True(lTables.UpdateLine(lConnection, lTable, new List<UpdateValue> { lUpdate }));
                // ReadTable returns a DataSet whose first table holds the rows.
                Assert.Equal("Reise", lTables.ReadTable(lConnection, lTable).Tables[0].Rows[0]["Name"]);

                // AddColumn, ColumnExists and DeleteColumn take the column from this second Table
                // object. It names the same table but lists only the Color column.
                var lColumn = new Table { Name = "Tags", Columns = new List<TableColumn> { new TableColumn { Name = "Color", Typ = "TEXT" } } };
                Assert.True(lTables.AddColumn(lConnection, lColumn));
                Assert.True(lTables.ColumnExists(lConnection, lColumn));
                Assert.True(lTables.DeleteColumn(lConnection, lColumn));
                Assert.False(lTables.ColumnExists(lConnection, lColumn));

                Assert.True(lTables.DeleteLine(lConnection, lTable, "ID = 1"));
                // After deleting row 1, the table is empty.
                Assert.Equal(0, lTables.ReadTable(lConnection, lTable).Tables[0].Rows.Count);
            }
        }

        [Fact]
        public void CompactsDatabaseAndReportsAWrongPassword()
        {
            string lPath = NewPath();
            // The password in the connection string must match the one the file is created with.
            string lConnection = $"Data Source={lPath};Version=3;Password=secret";
            var lTable = new Table { Name = "Notes", Columns = new List<TableColumn> { new TableColumn { Name = "Text", Typ = "TEXT" } } };
            using (var lDatabase = new Finanzmanager.Database.Database())
            using (var lTables = new Finanzmanager.Database.Table())
            {
                lDatabase.CreateDatabase(lPath, "secret");
                lTables.CreateTable(lConnection, lTable);
                var lValues = new DataTable();
                lValues.Columns.Add("Text");
                // 200 rows of 4000 characters put about 800,000 bytes of text into the file.
                for (int i = 0; i < 200; i++) lValues.Rows.Add(new string('x', 4000));
                lTables.InsertLine(lConnection, lTable, lValues);
                // The size check below needs this call to have removed every row, leaving the file
                // mostly free pages. The size is taken before compaction.
                lTables.DeleteLine(lConnection, lTable, "");
                long lBefore = new FileInfo(lPath).Length;

                Assert.True(lDatabase.CompactDatabase(lPath, "secret", false));
                // Compaction must cut the file to under a tenth of its size, for example below
                // about 80,000 bytes if it held the 800,000 bytes of text.
                Assert.True(new FileInfo(lPath).Length < lBefore / 10);
                // A wrong password makes compaction return false, and the table must still exist
                // afterwards.
                Assert.False(lDatabase.CompactDatabase(lPath, "wrong", false));
                Assert.True(lTables.TableExists(lConnection, lTable));
            }
        }
    }
}
