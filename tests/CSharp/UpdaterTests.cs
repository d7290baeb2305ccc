/*
 * Runs the database updater on small files built by hand in the old table layout and checks the
 * result. The version is raised, the old token tables become tags and tag relations, document
 * content moves to its own table, and booking dates and IDs are rewritten. NewDatabase and Create
 * build each file, and Read returns a table's rows for the assertions. A database that is too old
 * must be refused and left unchanged.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Publictypes;
using Finanzmanager.Contracts.Publictypes.Database;
using Xunit;

namespace Finanzmanager.Tests
{
    public class UpdaterTests
    {
        /// <summary>
        /// A database in the shape of version Version (6.4: tokens, token bookings, document content in
        /// 'Documents'), holding the empty tables the steps fill.
        /// </summary>
        private static string NewDatabase(string Version, out string Connection)
        {
            string lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".db3");
            Connection = $"Data Source={lPath};Version=3;Password=";
            new Finanzmanager.Database.Database().CreateDatabase(lPath);
            Create(Connection, "DatabaseInfos", new[] { "Key TEXT", "Value TEXT" }, new object[] { "Version", Version });
            // One booking at 14:30 on 5 March 2019. After the update, its date has no time and it
            // carries the UniqueID 'A 0001/2019'.
            Create(Connection, "Bookings", new[] { "Date DATETIME", "Kind TEXT" }, new object[] { new DateTime(2019, 3, 5, 14, 30, 0), "Ausgabe" });
            Create(Connection, "Tokens", new[] { "Name TEXT" }, new object[] { "Urlaub" });
            // Two token links: the first to booking 1 with no regular booking, the second to
            // regular booking 7 with no booking. They must come back as tag relations of item type
            // 1 and 2 respectively.
            Create(Connection, "TokenBookings", new[] { "TokenID INTEGER", "BookingID INTEGER", "RegularBookingID INTEGER" }, new object[] { 1, 1, 0 }, new object[] { 1, 0, 7 });
            // The document's bytes sit in Documents.Content here; the update moves them to
            // DocumentFiles under document ID 1.
            Create(Connection, "Documents", new[] { "Name TEXT", "Content BLOB" }, new object[] { "Beleg", new byte[] { 1, 2, 3 } });
            // Empty target tables for the update steps to fill.
            Create(Connection, "TagRelations", new[] { "TagID INTEGER", "AssociatedItemID INTEGER", "AssociatedItemType INTEGER" });
            Create(Connection, "Tags", new[] { "Name TEXT" });
            Create(Connection, "DocumentFiles", new[] { "DocumentID INTEGER", "Content BLOB" });
            Environment.SetEnvironmentVariable("appdata", Path.GetTempPath());
            return lPath;
        }

        /// <summary>
        /// Each column is given as 'Name TYPE' and split at the space. The DataTable's column types
        /// come from the first row's values, so every row must give a value of the same type for
        /// each column. With no rows, only the table is created.
        /// </summary>
        private static void Create(string Connection, string Name, string[] Columns, params object[][] Rows)
        {
            var lTable = new Table { Name = Name, Columns = Columns.Select(c => new TableColumn { Name = c.Split(' ')[0], Typ = c.Split(' ')[1] }).ToList() };
            new Finanzmanager.Database.Table().CreateTable(Connection, lTable);
            if (Rows.Length == 0) return;
            var lValues = new DataTable();
            for (int i = 0; i < Columns.Length; i++) lValues.Columns.Add(lTable.Columns[i].Name, Rows[0][i].GetType());
            foreach (var lRow in Rows) lValues.Rows.Add(lRow);
            new Finanzmanager.Database.Table().InsertLine(Connection, lTable, lValues);
        }

        /// <summary>
        /// Reads a whole table, which needs only the table's name.
        /// </summary>
        private static DataTable Read(string Connection, string Name) =>
            new Finanzmanager.Database.Table().ReadTable(Connection, new Table { Name = Name }).Tables[0];

        [Fact]
        public void UpdatesDatabaseFromVersion64To67()
        {
            string lPath = NewDatabase("6.4.0.0", out string lConnection);
            IDatabaseUpdater lUpdater = new Finanzmanager.DSU.Updater();
            var lMessages = new List<string>();
            // Collects every notification text so the success message can be checked.
            lUpdater.Notification += lMessages.Add;

            Assert.True(lUpdater.CheckDatabase(new Version(6, 7, 0, 0), lPath, "", lConnection));

            Assert.Equal(new Version(6, 7, 0, 0), new Finanzmanager.Database.Database().GetDatabaseInfos("", lPath).Version);
            Assert.Contains("Update successful.", lMessages);
            var lTables = new Finanzmanager.Database.Table();
            // All old token tables must be gone, whether or not they existed before.
            foreach (var lOld in new[] { "TokenBookings", "Tokens", "TokenRelations" })
                Assert.False(lTables.TableExists(lConnection, new Table { Name = lOld }));

            var lTag = Read(lConnection, "Tags").Rows.Cast<DataRow>().Single();
            Assert.Equal("Urlaub", lTag["Name"]);
            var lRelations = Read(lConnection, "TagRelations").Rows.Cast<DataRow>()
                .Select(r => $"{r["TagID"]}:{r["AssociatedItemID"]}:{r["AssociatedItemType"]}");
            // Relations come back in insert order: booking 1 as type 1 and regular booking 7 as
            // type 2, both with the new tag's ID.
            Assert.Equal(new[] { $"{lTag["ID"]}:1:1", $"{lTag["ID"]}:7:2" }, lRelations);

            var lFile = Read(lConnection, "DocumentFiles").Rows[0];
            // Convert.ToInt64 accepts whatever integer type the provider returns for the ID.
            Assert.Equal(1L, Convert.ToInt64(lFile["DocumentID"]));
            Assert.Equal(new byte[] { 1, 2, 3 }, (byte[])lFile["Content"]);
            var lDocuments = Read(lConnection, "Documents");
            // Documents loses its Content column and gains VirtualFolderID.
            Assert.False(lDocuments.Columns.Contains("Content"));
            Assert.True(lDocuments.Columns.Contains("VirtualFolderID"));

            var lBooking = Read(lConnection, "Bookings").Rows[0];
            Assert.Equal("A 0001/2019", lBooking["UniqueID"]);
            // The 14:30 time has been dropped from the booking date.
            Assert.Equal(new DateTime(2019, 3, 5), Convert.ToDateTime(lBooking["Date"]));
        }

        // As left by a 6.5.0 step that had moved the document content when a later part of it failed.
        [Fact]
        public void UpdatesAgainWhenTheDocumentContentWasMovedBefore()
        {
            string lPath = NewDatabase("6.4.0.0", out string lConnection);
            var lTables = new Finanzmanager.Database.Table();
            // Drops Documents.Content first, so the updater starts with the content column already
            // gone.
            Assert.True(lTables.DeleteColumn(lConnection, new Table { Name = "Documents", Columns = new List<TableColumn> { new TableColumn { Name = "Content" } } }));

            // The updater must still complete and reach 6.7.0.0.
            Assert.True(new Finanzmanager.DSU.Updater().CheckDatabase(new Version(6, 7, 0, 0), lPath, "", lConnection));

            Assert.Equal(new Version(6, 7, 0, 0), new Finanzmanager.Database.Database().GetDatabaseInfos("", lPath).Version);
        }

        [Fact]
        public void RefusesDatabaseOlderThan64()
        {
            string lPath = NewDatabase("6.3.0.0", out string lConnection);

            // Version 6.3 is refused with an exception of exactly type Exception.
            var lError = Assert.Throws<Exception>(() => new Finanzmanager.DSU.Updater().CheckDatabase(new Version(6, 7, 0, 0), lPath, "", lConnection));

            Assert.Contains("too old", lError.Message);
            Assert.Equal(new Version(6, 3, 0, 0), new Finanzmanager.Database.Database().GetDatabaseInfos("", lPath).Version);
            Assert.True(new Finanzmanager.Database.Table().TableExists(lConnection, new Table { Name = "TokenBookings" }));
        }
    }
}
