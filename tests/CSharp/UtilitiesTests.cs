/*
 * Exercises the storage provider, the Where filter parser and the logger against files in the temp
 * folder, each test using its own randomly named file so tests share no state. The provider tests
 * write through one Provider, dispose it, then open a second Provider on the same file, so every
 * later assertion checks what was persisted rather than what was held in memory. The lock and
 * logger tests inspect the files on disk only after the using block has ended.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Finanzmanager.Utilities.Logging;
using Finanzmanager.Utilities.XDB;
using Finanzmanager.Utilities.XDB.Exceptions;
using Finanzmanager.Utilities.XDB.Model;
using Xunit;

namespace Finanzmanager.Tests
{
    public class UtilitiesTests
    {
        /// <summary>
        /// Used as the key for Insert and as tableName for Update, ReadValues and Delete, so all of
        /// these calls address the same journal table.
        /// </summary>
        private const string Journal = "dataaccess.booking/journal/bookings";

        /// <summary>
        /// Returns only a path and does not create the file, which the lock test relies on when it
        /// asserts that the database file is still absent.
        /// </summary>
        private static string NewFile(string Extension) { return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + Extension); }

        // The calls are made in the form the meta database (Finanzmanager/src/Controller/MetaDatabase.cs) makes them.
        [Fact]
        public void ProviderWritesReadsUpdatesAndDeletesValues()
        {
            string lFile = NewFile(".db");
            using (Provider lProvider = new Provider(lFile))
            {
                // A plain key-value insert with no dataType, read back unchanged as a string.
                Assert.True(lProvider.Insert(key: "bookings/view/highlighted.bookings", value: "3,7"));
                Assert.Equal("3,7", lProvider.ReadValue<string>("bookings/view/highlighted.bookings"));
                // Appends three booking entries: ids 1, 2 and 3 with lastchanged 100, 200 and 300.
                for (int i = 1; i <= 3; i++)
                    Assert.True(lProvider.Insert(key: Journal, dataType: "booking", meta: new { id = i, action = "insert", lastchanged = i * 100L },
                        writeAction: Provider.EWriteAction.APPEND, persistent: true));
                // Only id 2 matches, so the returned count must be exactly 1; its lastchanged
                // becomes 250.
                Assert.Equal(1, lProvider.Update(where: new Where("[id] = 2"), tableName: Journal, dataType: "booking", meta: new { id = 2, action = "update", lastchanged = 250L }));
            }
            // A fresh Provider on the same file shows that both the key-value entry and the
            // journal survived disposal of the first one.
            using (Provider lProvider = new Provider(lFile))
            {
                List<dynamic> lJournal = lProvider.ReadValues(tableName: Journal);
                // Only entries that carry an id are kept, and the ids are inserted as ints but
                // compared as the strings "1", "2" and "3".
                Assert.Equal(new[] { "1", "2", "3" }, lJournal.Where(lEntry => lEntry.ContainsKey("id")).Select(lEntry => (string)lEntry.id));
                Assert.Equal("3,7", lProvider.ReadValue<string>("bookings/view/highlighted.bookings"));
                // Entry 2 (250) and entry 3 (300) both match, so First must return id 2 in
                // insertion order, which carries the updated action.
                dynamic lEntry2 = lProvider.ReadValues(where: new Where("[lastchanged] >= 200"), tableName: Journal, dataType: "booking").First();
                Assert.Equal("update", (string)lEntry2.action);
                // Removes only entry 3, which leaves two journal entries for the unfiltered count
                // below.
                Assert.True(lProvider.Delete(where: new Where("[id] > 2"), tableName: Journal, dataType: "booking"));
                Assert.Equal(2, lProvider.ReadValues(tableName: Journal).Count);
            }
        }

        // Another running instance holds the lock file with its own id.
        [Fact]
        public void ProviderWritesOnlyWhenNoOtherInstanceHoldsTheLock()
        {
            string lFile = NewFile(".db");
            // A lock file next to the database holding a different Guid makes the provider treat
            // the database as owned by another instance.
            File.WriteAllText(lFile + ".lck", Guid.NewGuid() + Environment.NewLine);
            using (Provider lProvider = new Provider(lFile))
            {
                // The persistent write must fail while the foreign lock exists, and the database
                // file must not have been created.
                Assert.ThrowsAny<Exception>(() => lProvider.Insert(key: Journal, dataType: "booking", meta: new { id = 1 }, writeAction: Provider.EWriteAction.APPEND, persistent: true));
                Assert.False(File.Exists(lFile));
                // The lock is removed before disposal, and afterwards the database file must exist
                // on disk.
                File.Delete(lFile + ".lck");
            }
            Assert.True(File.Exists(lFile));
        }

        [Fact]
        public void WhereFiltersWithComparisonsAndGroups()
        {
            using (Provider lProvider = new Provider(NewFile(".db")))
            {
                // Ids 1 to 4 get the paths odd, even, odd, even; they are kept non-persistent,
                // since only the filtering is tested.
                for (int i = 1; i <= 4; i++)
                    lProvider.Insert("virtual.folders/mappings", "mapping", new { id = i, path = (i % 2 == 0) ? "even" : "odd" }, writeAction: Provider.EWriteAction.APPEND, persistent: false);
                // Returns the ids of the matching mappings joined with commas, for example
                // "1,2,3".
                Func<string, string> lIds = lQuery => string.Join(",", lProvider.ReadValues(new Where(lQuery), "virtual.folders/mappings", dataType: "mapping").Select(lEntry => (string)((dynamic)lEntry).id));

                Assert.Equal("1,2,3", lIds("[id] <= 3"));
                // [id] < 2 yields 1 and [id] >= 3 yields 3 and 4, so Or gives "1,3,4".
                Assert.Equal("1,3,4", lIds("[id] < 2 Or [id] >= 3"));
                Assert.Equal("2", lIds("[id] < 4 And [path] = 'even'"));
                // The path filter gives 2 and 4, and the bracketed group (2, or more than 3) also
                // gives 2 and 4, so the result is "2,4".
                Assert.Equal("2,4", lIds("[path] <> 'odd' And ([id] = 2 Or [id] > 3)"));
                // A doubled operator is already rejected by the Where constructor, before any
                // query runs.
                Assert.Throws<ParseRuleException>(() => new Where("[id] = = 1"));
            }
        }

        [Fact]
        public void LoggerWritesLogFileHonouringTheLevel()
        {
            string lFile = NewFile(".log");
            // With the level set to Warning, Normal messages are dropped.
            using (Logger lLogger = new Logger(Logger.ELogLevel.Warning, "1", lFile))
            {
                lLogger.WriteLog("nur zur Info", Logger.ELogLevel.Normal);
                lLogger.WriteLog("Warnung", "Import", Logger.ELogLevel.Warning);
                // The exception overload takes no class name, so the entry is written as ERROR
                // with "No Class", followed by the exception message.
                lLogger.WriteLog("Fehler beim Speichern.", new InvalidOperationException("kaputt"));
            }
            string lLog = File.ReadAllText(lFile);
            Assert.DoesNotContain("nur zur Info", lLog);
            // The level label is padded to nine characters: WARNING (7) plus two spaces, and ERROR
            // (5) plus four spaces.
            Assert.Contains("WARNING  Import  Warnung", lLog);
            Assert.Contains("ERROR    No Class  Fehler beim Speichern.", lLog);
            Assert.Contains("Message: kaputt", lLog);
        }
    }
}
