/*
 * Before each test, builds a throwaway database and everything the data-access layer needs to work
 * on it. A Unity container maps every contract to its implementation. A DatabaseInfo pointing at a
 * random temp file is registered as the shared instance, the file is created, and every schema
 * table missing from it is created from the XML. Each test then works only through the Main
 * singleton, whose controllers insert, read, update and delete model objects, and checks the
 * results by reading them back. Because xUnit builds a new class instance for every test, each
 * test starts from its own fresh file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Finanzmanager.Contracts.AES;
using Finanzmanager.Contracts.Database;
using Table = Finanzmanager.Contracts.Publictypes.Database.Table;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.DataAccess;
using Finanzmanager.DataAccess.Contract.Table;
using Microsoft.Practices.Unity;
using Xunit;
using Ctl = Finanzmanager.DataAccess.Controller.Table;

namespace Finanzmanager.Tests
{
    /// <summary>
    /// Finanzmanager.DataAccess's Main over a fresh SQLite file whose tables come from Finanzmanager's Tables.xml, wired as the app does.
    /// </summary>
    public class DataAccessTests
    {
        /// <summary>
        /// One container per test instance holds all registrations and the shared DatabaseInfo, so
        /// tests never see each other's database.
        /// </summary>
        private readonly IUnityContainer mContainer = new UnityContainer();
        /// <summary>
        /// Resolved only at the end of the constructor, once DatabaseInfo is registered and the
        /// tables exist.
        /// </summary>
        private readonly Main mMain;

        public DataAccessTests()
        {
            // Main gets a ContainerControlledLifetimeManager, so every Resolve<Main> from this
            // container returns the same instance. The other mappings give a new object per
            // resolution. The controller types come from the Ctl alias.
            mContainer.RegisterType<ITable, Finanzmanager.Database.Table>().RegisterType<IDatabase, Finanzmanager.Database.Database>()
                .RegisterType<IAES, Finanzmanager.AES.Converter>().RegisterType<IXmlTableReader, Finanzmanager.Xml.XmlTableReader>()
                .RegisterType<Main>(new ContainerControlledLifetimeManager())
                .RegisterType<IAccount, Ctl.Account>().RegisterType<IAccountCategory, Ctl.AccountCategory>().RegisterType<IBankAccount, Ctl.BankAccount>()
                .RegisterType<IBooking, Ctl.Booking>().RegisterType<IBookingTemplate, Ctl.BookingTemplate>().RegisterType<ICategory, Ctl.Category>()
                .RegisterType<IDocument, Ctl.Document>().RegisterType<IDocumentCategory, Ctl.DocumentCategory>().RegisterType<IRegularBooking, Ctl.RegularBooking>()
                .RegisterType<IRegularBookingBooking, Ctl.RegularBookingBooking>().RegisterType<ISplitBookingEntry, Ctl.SplitBookingEntry>()
                .RegisterType<ITag, Ctl.Tag>().RegisterType<ITagRelation, Ctl.TagRelation>().RegisterType<IUser, Ctl.User>().RegisterType<IVirtualFolder, Ctl.VirtualFolder>();

            // DatabaseInfo is not registered yet, so Unity builds a new one. RegisterInstance
            // below then makes this object, with its File set, the one every later
            // Resolve<DatabaseInfo> receives, including the one in
            // SchemaHoldsEveryTableAndTheCurrentVersion.
            var lInfo = mContainer.Resolve<DatabaseInfo>();
            // GetRandomFileName plus '.db3' gives each test instance its own new file in the temp
            // folder.
            lInfo.File = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".db3");
            mContainer.RegisterInstance(lInfo);
            // Creates the file with whatever password the DatabaseInfo carries. All later table
            // calls go through its GetConnectionString.
            mContainer.Resolve<IDatabase>().CreateDatabase(lInfo.File, lInfo.Password);

            // As Finanzmanager's Tables.CheckTables: every schema table that is missing is created from the XML.
            var lTables = mContainer.Resolve<ITable>();
            // The using covers the whole loop, so the schema stream stays open while the results
            // of GetAllTableSchema are enumerated, and closes after the last one.
            using (var lStream = File.OpenRead(SchemaFile()))
                foreach (var lXml in mContainer.Resolve<IXmlTableReader>().GetAllTableSchema(lStream))
                {
                    // Copies the parsed schema entry into the Table type that ITable works with:
                    // name, primary key settings, column list and default rows.
                    var lTable = new Table { Name = lXml.Name, PrimaryKey = lXml.PrimaryKey, CreatePrimaryKey = lXml.CreatePrimaryKey, Columns = lXml.Columns, DefaultContent = lXml.DefaultContent };
                    // Only absent tables are created. A false return from CreateTable fails the
                    // constructor, and with it the test that was about to run.
                    if (!lTables.TableExists(lInfo.GetConnectionString(), lTable))
                        Assert.True(lTables.CreateTable(lInfo.GetConnectionString(), lTable));
                }
            mMain = mContainer.Resolve<Main>();
        }

        /// <summary>
        /// Finds the schema file in the source tree. Starting from the test assembly's folder, it
        /// climbs parent folders until one contains a 'Finanzmanager' folder, so the tests must run
        /// from somewhere below that folder.
        /// </summary>
        private static string SchemaFile()
        {
            var lDir = new FileInfo(typeof(DataAccessTests).Assembly.Location).Directory;
            while (!Directory.Exists(Path.Combine(lDir.FullName, "Finanzmanager")))
                lDir = lDir.Parent;
            return Path.Combine(lDir.FullName, "Finanzmanager", "src", "Resources", "Schemata", "Tables.xml");
        }

        [Fact]
        public void SchemaHoldsEveryTableAndTheCurrentVersion()
        {
            var lInfo = mContainer.Resolve<DatabaseInfo>();
            // Reads every public static property of DatabaseInfo as a table name and checks that
            // the table exists. The property name is the failure message, so a missing table is
            // named in the report. Each such property must hold a string, or the cast throws.
            foreach (PropertyInfo lName in typeof(DatabaseInfo).GetProperties(BindingFlags.Public | BindingFlags.Static))
                Assert.True(mContainer.Resolve<ITable>().TableExists(lInfo.GetConnectionString(), new Table { Name = (string)lName.GetValue(null) }), lName.Name);
            Assert.Equal(new Version(6, 7, 0, 0), lInfo.Database.Version);
        }

        [Fact]
        public void CategoriesAreStoredWithTheirParent()
        {
            // Insert is expected to write the new row's ID back into the passed object. The
            // child's parent link and the lookups below depend on lParent.ID and lChild.ID.
            var lParent = new Model.Category { Name = "Haushalt" };
            Assert.True(mMain.Category.Insert(lParent));
            var lChild = new Model.Category { Name = "Strom", Parent = lParent };
            Assert.True(mMain.Category.Insert(lChild));

            // Reading all categories must rebuild the parent as an object with its name, not only
            // its ID.
            Assert.Equal("Haushalt", mMain.Category.GetAll().Find(l => l.ID == lChild.ID).Parent.Name);
            lChild.Name = "Gas";
            // The second argument is the WHERE condition as raw text: 'ID=' followed by the
            // number.
            Assert.True(mMain.Category.Update(lChild, "ID=" + lChild.ID));
            Assert.Equal("Gas", mMain.Category.GetCategory(lChild.ID).Name);
            // Renaming must not drop the parent link.
            Assert.Equal(lParent.ID, mMain.Category.GetCategory(lChild.ID).Parent.ID);

            Assert.True(mMain.Category.Delete("ID=" + lChild.ID));
            // A deleted ID gives null from GetCategory.
            Assert.Null(mMain.Category.GetCategory(lChild.ID));
        }

        [Fact]
        public void UsersAreStoredAndTheDefaultUserIsFound()
        {
            // With no users stored, there is nothing to return.
            Assert.Null(mMain.User.GetUserInformation());
            Assert.True(mMain.User.Insert(new Model.User { Name = "Anna", Password = "" }));
            // Without a default user the first user stands in.
            Assert.Equal("Anna", mMain.User.GetUserInformation().Name);
            // The apostrophe in this name has to survive insert, lookup by name and being renamed
            // by Update. This user is flagged as the default.
            Assert.True(mMain.User.Insert(new Model.User { Name = "O'Neil", isDefault = true, HideMyData = true }));

            // Once a default user exists, it is returned instead of the first user.
            var lDefault = mMain.User.GetUserInformation();
            Assert.Equal("O'Neil", lDefault.Name);
            Assert.True(lDefault.HideMyData);
            lDefault.Name = "Ben";
            Assert.True(mMain.User.Update(lDefault));
            // Lookup by the new name finds the same ID and the old name finds nothing, so Update
            // changed the row in place. The count of two below confirms no row was added.
            Assert.Equal(lDefault.ID, mMain.User.GetUserInformation("Ben").ID);
            Assert.Null(mMain.User.GetUserInformation("O'Neil"));
            Assert.Equal(2, mMain.User.GetAll().Count);
        }

        [Fact]
        public void BankAccountsBelongToTheirUser()
        {
            Assert.True(mMain.User.Insert(new Model.User { Name = "Anna", isDefault = true }));
            var lUser = mMain.User.GetUserInformation();
            // The 12.5m balance and the start date are compared exactly after the round trip, so
            // decimal and date must come back unchanged.
            var lAccount = new Model.BankAccount { Name = "Giro", User = lUser, StartBalance = 12.5m, StartDate = new DateTime(2020, 3, 5), IsActive = true };
            // This overload reports the new row's ID through the out parameter; a positive value
            // means a row was written.
            Assert.True(mMain.BankAccount.Insert(lAccount, out int lID));
            Assert.True(lID > 0);

            // Looks the account up by user ID and account ID; the owning user comes back with its
            // name.
            var lRead = mMain.BankAccount.GetBankAccount(lUser.ID, lID);
            // Comparing tuples checks all five values in one assertion and shows all of them if
            // any differs.
            Assert.Equal(("Giro", 12.5m, new DateTime(2020, 3, 5), true, "Anna"), (lRead.Name, lRead.StartBalance, lRead.StartDate, lRead.IsActive, lRead.User.Name));
            lRead.Name = "Spar";
            Assert.True(mMain.BankAccount.Update(lRead));
            // GetAll is filtered by user: the owner sees the one renamed account, and the next
            // user ID sees none.
            Assert.Equal("Spar", Assert.Single(mMain.BankAccount.GetAll(lUser.ID)).Name);
            Assert.Empty(mMain.BankAccount.GetAll(lUser.ID + 1));
            // A missing account comes back as an empty, unsaved one, not null.
            Assert.True(mMain.BankAccount.GetBankAccount(lUser.ID + 1, lID).ID <= 0);

            // Delete takes a raw WHERE condition. GetAll without a user ID lists the accounts of
            // all users, so an empty result shows the row is gone.
            Assert.True(mMain.BankAccount.Delete("ID=" + lID));
            Assert.Empty(mMain.BankAccount.GetAll());
        }

        [Fact]
        public void TagsAreStoredOnceAndJournaled()
        {
            var lJournal = new List<string>();
            // Each journal event is recorded as 'type:action:name'. The parts come from the
            // event's second argument and from the 'action' and 'name' entries of its first.
            mMain.JournalInfo += (m, t) => lJournal.Add(t + ":" + m["action"] + ":" + m["name"]);

            var lTag = new Model.Tag { Name = "Urlaub" };
            // Insert takes the tag by ref, so the controller can hand back the stored tag with its
            // ID.
            Assert.True(mMain.Tags.Insert(ref lTag));
            var lSame = new Model.Tag { Name = "Urlaub" };
            // Inserting the same name again still reports success, but yields the existing tag's
            // ID and no second row.
            Assert.True(mMain.Tags.Insert(ref lSame));
            Assert.Equal(lTag.ID, lSame.ID);
            Assert.Single(mMain.Tags.GetAll());

            lTag.Name = "Reise";
            Assert.True(mMain.Tags.Update(lTag, "ID=" + lTag.ID));
            Assert.Equal("Reise", mMain.Tags.Get(new Model.Tag { ID = lTag.ID }, true).Name);
            Assert.True(mMain.Tags.Delete(lTag));
            Assert.Empty(mMain.Tags.GetAll());
            // The journal must hold exactly these three entries in order. The second insert of the
            // same name adds no entry, and the delete logs the name current at that time.
            Assert.Equal(new[] { "tag:insert:Urlaub", "tag:update:Reise", "tag:delete:Reise" }, lJournal);
        }

        [Fact]
        public void TagRelationsFollowTheGivenTags()
        {
            var lType = Model.TagRelation.EAssociatedItemType.RegularBooking;
            // Saving relations for item 7 with two tags not yet stored creates both tags and one
            // relation per tag.
            Assert.True(mMain.Tags.SaveRelations(7, lType, new List<Model.Tag> { new Model.Tag { Name = "A" }, new Model.Tag { Name = "B" } }));
            Assert.Equal(2, mMain.TagRelation.GetAll(lType).Count);

            // Reads the stored tag A back by name, so its ID is known.
            var lA = mMain.Tags.Get(new Model.Tag { Name = "A" });
            // Saving again with only A replaces the earlier set: B's relation goes and A's stays.
            Assert.True(mMain.Tags.SaveRelations(7, lType, new List<Model.Tag> { lA }));
            Assert.Equal(lA.ID, Assert.Single(mMain.TagRelation.GetAll(lType)).TagID);
            // Relations are kept per item type, and none exist for bookings.
            Assert.Empty(mMain.TagRelation.GetAll(Model.TagRelation.EAssociatedItemType.Booking));

            // Deleting a tag drops its relations too.
            Assert.True(mMain.Tags.Delete(lA));
            // B's relation was already removed above, so after deleting A the relation table is
            // empty.
            Assert.Empty(mMain.TagRelation.GetAll());
        }

        [Fact]
        public void AccountsAndTheirCategoriesAreStoredAsATree()
        {
            var lRoot = new Model.CategoryBase { Name = "Online" };
            // Category insert writes the ID back into the object that the child's Parent refers
            // to.
            Assert.True(mMain.AccountCategory.Insert(lRoot));
            var lChild = new Model.CategoryBase { Name = "Shops", Parent = lRoot };
            Assert.True(mMain.AccountCategory.Insert(lChild));
            var lAccount = new Model.Account { Name = "Shop", Benutzer = "anna", Icon = 3, Category = lChild };
            Assert.True(mMain.Account.Insert(lAccount));
            // An account with no category is rejected with an exception of exactly type Exception,
            // since Assert.Throws does not accept derived types.
            Assert.Throws<Exception>(() => mMain.Account.Insert(new Model.Account { Name = "ohne Kategorie" }));

            var lTree = mMain.AccountCategory.GetAll();
            // GetAll returns categories with their Children filled, and the root found by ID has
            // exactly one child.
            Assert.Equal("Shops", Assert.Single(lTree.Find(l => l.ID == lRoot.ID).Children).Name);
            lAccount.Notiz = "neu";
            Assert.True(mMain.Account.Update(lAccount));
            var lRead = Assert.Single(mMain.Account.GetAll());
            // Category.ID is compared rather than the object, so the read account must carry the
            // child category's ID.
            Assert.Equal(("Shop", "anna", 3, "neu", lChild.ID), (lRead.Name, lRead.Benutzer, lRead.Icon, lRead.Notiz, lRead.Category.ID));

            // Deleting the root removes its child category and the accounts in it.
            Assert.True(mMain.AccountCategory.Delete(lTree.Find(l => l.ID == lRoot.ID)));
            // The root passed to Delete was taken from the read tree, so it carries its Children.
            // Afterwards neither categories nor accounts remain.
            Assert.Empty(mMain.AccountCategory.GetAll());
            Assert.Empty(mMain.Account.GetAll());
        }

        [Fact]
        public void DocumentsAreStoredWithCategoryAndContent()
        {
            var lCategory = new Model.CategoryBase { Name = "Belege" };
            Assert.True(mMain.DocumentCategory.Insert(lCategory));
            // Lenght is set by hand to match the three bytes of Content. VirtualFolderId 4 is
            // stored and read back as given.
            var lDocument = new Model.Document { Name = "Rechnung", FileName = "r.pdf", Lenght = 3, Content = new byte[] { 1, 2, 3 }, Category = lCategory, VirtualFolderId = 4 };
            Assert.True(mMain.Document.Insert(lDocument));
            // A document without a category is rejected, like an account without one.
            Assert.Throws<Exception>(() => mMain.Document.Insert(new Model.Document { Name = "ohne Kategorie" }));

            var lRead = Assert.Single(mMain.Document.GetAll());
            // 3L and 4 match the types of Lenght and VirtualFolderId, so the tuples compare equal.
            // The category comes back with its name.
            Assert.Equal(("Rechnung", "r.pdf", 3L, 4, "Belege"), (lRead.Name, lRead.FileName, lRead.Lenght, lRead.VirtualFolderId, lRead.Category.Name));
            // Content is read separately from the document list, by document ID.
            Assert.Equal(new byte[] { 1, 2, 3 }, mMain.Document.GetFileContent(lDocument.ID));
            Assert.True(mMain.Document.UpdateFileContent(lDocument.ID, new byte[] { 9 }));
            Assert.Equal(new byte[] { 9 }, mMain.Document.GetFileContent(lDocument.ID));
            lRead.Notice = "bezahlt";
            // Update with false must leave the stored content alone: afterwards the content is
            // still the single byte 9.
            Assert.True(mMain.Document.Update(lRead, false));
            Assert.Equal("bezahlt", Assert.Single(mMain.Document.GetAll()).Notice);
            Assert.Equal(new byte[] { 9 }, mMain.Document.GetFileContent(lDocument.ID));
            // Writing content for ID 0, which no inserted document has, throws.
            Assert.Throws<Exception>(() => mMain.Document.UpdateFileContent(0, new byte[] { 1 }));

            // Deleting the category deletes its documents and their content.
            Assert.True(mMain.DocumentCategory.Delete(Assert.Single(mMain.DocumentCategory.GetAll())));
            Assert.Empty(mMain.Document.GetAll());
            // After the cascade, the content lookup gives null, not an empty array.
            Assert.Null(mMain.Document.GetFileContent(lDocument.ID));
        }

        [Fact]
        public void VirtualFoldersAreStored()
        {
            var lFolder = new Model.VirtualFolder { Name = "Steuer", Path = "/2020" };
            Assert.True(mMain.VirtualFolders.Insert(lFolder));
            lFolder.Name = "Steuern";
            Assert.True(mMain.VirtualFolders.Update(lFolder));
            // Get by ID must return both the updated name and the unchanged path.
            Assert.Equal(("Steuern", "/2020"), (mMain.VirtualFolders.Get(lFolder.ID).Name, mMain.VirtualFolders.Get(lFolder.ID).Path));
            Assert.Single(mMain.VirtualFolders.GetAll());
            Assert.True(mMain.VirtualFolders.Delete(lFolder));
            // A deleted folder gives null from Get.
            Assert.Null(mMain.VirtualFolders.Get(lFolder.ID));
        }
    }
}
