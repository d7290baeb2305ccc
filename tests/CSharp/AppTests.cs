/*
 * Runs the program's non-WPF classes against a temporary %APPDATA% folder. The constructor points
 * the environment at that folder before each test. The first test loads the program's Unity
 * configuration and resolves the mapped interfaces, the shared objects and the logger. The second
 * writes journal entries through one MetaDatabase and reads them back through a fresh one. The
 * third lists temp files with and without a due time and checks that CleanUp deletes only the due
 * ones and any folder they leave empty.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using Finanzmanager.Contracts.AES;
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Export;
using Finanzmanager.Contracts.Import;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Controller;
using Finanzmanager.CustomTypes.MetaDatabase;
using Finanzmanager.DataAccess;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Utilities.Logging;
using Microsoft.Practices.Unity;
using Microsoft.Practices.Unity.Configuration;
using Xunit;

namespace Finanzmanager.Tests
{
    /// <summary>
    /// Classes of the program (Finanzmanager.exe) that run without WPF, used as the program uses them.
    /// </summary>
    [Collection("APPDATA")]
    public class AppTests
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own random folder under
        /// the system temp path.
        /// </summary>
        private readonly string mAppData = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public AppTests()
        {
            // The program keeps its files under %APPDATA%\SybeTro; its classes read the variable as "APPDATA",
            // "AppData" (MetaDatabase) and "appdata" (Finanzmanager.DSU's Updater).
            Directory.CreateDirectory(Path.Combine(mAppData, "SybeTro"));
            // Setting every spelling covers platforms where variable names are case-sensitive; on
            // Windows the three calls set one and the same variable. Environment variables are
            // process-wide, which is why the class sits in the "APPDATA" collection: xUnit does
            // not run tests of one collection in parallel.
            foreach (string lName in new[] { "APPDATA", "AppData", "appdata" })
                Environment.SetEnvironmentVariable(lName, mAppData);
        }

        [Fact]
        public void ContainerFromTheProgramsConfigResolvesEveryMappedInterface()
        {
            // As App.InitializeContainer: the "unity" section of Finanzmanager.exe.config configures the container.
            var lMap = new ExeConfigurationFileMap { ExeConfigFilename = typeof(MetaDatabase).Assembly.Location + ".config" };
            // The config file is looked up beside the assembly that holds MetaDatabase. If it has
            // no "unity" section, lSection is null and the test fails at Configure.
            var lSection = (UnityConfigurationSection)ConfigurationManager.OpenMappedExeConfiguration(lMap, ConfigurationUserLevel.None).GetSection("unity");
            var lContainer = new UnityContainer();
            lSection.Configure(lContainer);

            // Resolve throws for an interface the configuration does not map. The type name is
            // passed as the assertion message, so a failure names the interface.
            foreach (Type lType in new[] { typeof(IDatabase), typeof(ITable), typeof(IDatabaseUpdater), typeof(IDatabaseChecker), typeof(IAES), typeof(IXml),
                typeof(IXmlLanguageReader), typeof(IXmlTableReader), typeof(IImport), typeof(IExcel), typeof(IAccount), typeof(IAccountCategory),
                typeof(IBankAccount), typeof(IBooking), typeof(IBookingTemplate), typeof(ICategory), typeof(IDocument), typeof(IDocumentCategory),
                typeof(IRegularBooking), typeof(IRegularBookingBooking), typeof(ISplitBookingEntry), typeof(ITag), typeof(ITagRelation), typeof(IUser),
                typeof(IVirtualFolder) })
                Assert.True(lType.IsInstanceOfType(lContainer.Resolve(lType)), lType.Name);

            // Main and DatabaseInfo are shared, the error log is written under %APPDATA%.
            Assert.Same(lContainer.Resolve<Main>(), lContainer.Resolve<Main>());
            // Getting the same object twice shows that the configuration registers these types
            // with one shared instance.
            Assert.Same(lContainer.Resolve<DatabaseInfo>(), lContainer.Resolve<DatabaseInfo>());
            // Both paths use forward slashes before comparing, so the check does not depend on the
            // separator the logger uses.
            using (Logger lLogger = lContainer.Resolve<Logger>())
                Assert.Equal(Path.Combine(mAppData, "SybeTro", "Error.log").Replace('\\', '/'), lLogger.LogFilePath.Replace('\\', '/'));
        }

        [Fact]
        public void JournalKeepsOneEntryPerIdAndTheFirstNameOfATag()
        {
            // The first MetaDatabase writes the entries, and the second one, opened after it is
            // disposed, must read them back from the file.
            using (var lMeta = new MetaDatabase())
            {
                // The dictionaries Finanzmanager.DataAccess's Main hands to MetaDatabase.UpdateJournal (App.OnStartup joins the two).
                Assert.True(lMeta.UpdateJournal(new Dictionary<string, string> { { "id", "5" }, { "action", "" } }, "booking"));
                Assert.True(lMeta.UpdateJournal(new Dictionary<string, string> { { "id", "5" }, { "action", "Update" } }, "booking"));
                Assert.True(lMeta.UpdateJournal(new Dictionary<string, string> { { "id", "3" }, { "name", "Urlaub" }, { "previous", "" }, { "action", "" } }, "tag"));
                // Tag 3 renamed from "Urlaub" to "Reise": the journal keeps one entry, holding the
                // newest name and the earliest previous name.
                Assert.True(lMeta.UpdateJournal(new Dictionary<string, string> { { "id", "3" }, { "name", "Reise" }, { "previous", "Urlaub" }, { "action", "" } }, "tag"));
                // A "document" entry with only an id is refused with false, not with an exception.
                Assert.False(lMeta.UpdateJournal(new Dictionary<string, string> { { "id", "1" } }, "document"));
            }

            // The journal is kept in the file, so a later start still sends these entries.
            using (var lMeta = new MetaDatabase())
            {
                Assert.Equal("Update", Assert.Single(lMeta.GetBookingJournal()).Action);
                // A time one minute in the future returns nothing, so the argument acts as a lower
                // bound on when the entries were made.
                Assert.Empty(lMeta.GetBookingJournal(DateTime.Now.AddMinutes(1)));
                TagJournalEntry lTag = Assert.Single(lMeta.GetTagJournal());
                Assert.Equal(new[] { "Reise", "Urlaub" }, new[] { lTag.Name, lTag.PreviousName });

                Assert.True(lMeta.CleanupJournal("tag"));
                Assert.Empty(lMeta.GetTagJournal());
                // Cleaning the tag journal is supported and empties it, while cleaning the booking
                // journal throws.
                Assert.Throws<NotSupportedException>(() => lMeta.CleanupJournal("booking"));
            }
        }

        [Fact]
        public void CleanUpDeletesDueTempFilesAndTheirEmptyFolder()
        {
            // This file is listed for cleanup with a due time one day ahead, so the first CleanUp
            // must keep it.
            string lLater = TempFile.GetTempfilename("pdf", true, DateTime.Now.AddDays(1), "AppTests");
            // Given no due time, this file is due at once; the extension is passed with a dot here
            // and without one above.
            string lDue = TempFile.GetTempfilename(".pdf");
            File.WriteAllText(lLater, "x");
            File.WriteAllText(lDue, "x");
            // Both files share one folder, so the folder can only be empty, and deleted, once both
            // are gone.
            Assert.Equal(Path.GetDirectoryName(lLater), Path.GetDirectoryName(lDue));

            // CleanUp returns true and deletes only the files whose due time has passed.
            Assert.True(TempFile.CleanUp());
            Assert.True(File.Exists(lLater));
            Assert.False(File.Exists(lDue));

            // Listed again as due now: the file goes, and with it the folder it leaves empty.
            TempFile.AddFilenameToCleanupList(lLater);
            // Listing the file again without a time makes it due now, so this run deletes it and
            // then the folder it empties.
            Assert.True(TempFile.CleanUp());
            Assert.False(Directory.Exists(Path.GetDirectoryName(lLater)));
        }
    }
}
