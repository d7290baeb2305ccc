/*
 * Maps periodic bookings between Model.RegularBooking objects and rows of the regular-bookings
 * table, and offers read, insert, update and delete on that table. Inserts build a DataTable
 * through ToDataTable and FillDataRow, and updates build an UpdateValue through ToUpdateValues;
 * both are then sent through TableManager on DatabaseInfo.Connection. Reads pass
 * TableManager.ReadTable results to ToRegularBooking, which turns the stored IDs back into bank
 * account, user, category and tag objects loaded through the Unity container. After a successful
 * insert or update, the booking's IsChanged flag is cleared and its tags are written with
 * SaveTagRelations, so the database ID must already be on the booking at that point. Delete
 * removes the tag relations of the matching bookings before it removes the rows.
 */
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Finanzmanager.DataAccess.Controller.Table
{
    using Table = Finanzmanager.Contracts.Publictypes.Database.Table;
    /// <summary>
    /// Abbildung der Periodischen Buchungen
    /// </summary>
    public class RegularBooking : ControllerBase, IRegularBooking
    {
        #region ..underlying stuff.....

        #region ..construction.........

        /// <summary>
        /// Socket für direkte Abfragen
        /// </summary>
        /// <param name="Unity">Unity-Container für Instanzierung</param>
        public RegularBooking(IUnityContainer Unity) : base(Unity) { }

        #endregion

        #region ..datatable..........

        /// <summary>
        /// Liefert ein Datatable mit Werten für Periodische Buchungen
        /// </summary>
        /// <param name="Values">Werte für befüllung des Datatable</param>
        /// <returns>Datatable</returns>
        private DataTable ToDataTable(List<Model.RegularBooking> Values)
        {
            // Builds one table with a row per booking, in list order. The columns are created by
            // FillDataRow on the first row, so an empty list gives a table with no columns and no
            // rows.
            try
            {
                DataTable lDataTable = new DataTable();
                foreach (Model.RegularBooking lValue in Values)
                {
                    DataRow lDataRow = lDataTable.NewRow();
                    // Each row is appended before it is filled, so row i always holds booking i.
                    // Insert relies on this when it copies the generated IDs back by index.
                    lDataTable.Rows.Add(lDataRow);
                    FillDataRow(lValue, ref lDataRow);
                }
                return lDataTable;
            }
            catch (Exception ex)
            {
                // Any failure, including a null list, is wrapped in a plain Exception that names
                // the function and keeps the original as InnerException.
                throw new Exception("Function[ToDataTable]", ex);
            }
        }
        /// <summary>
        /// Liefert ein Datatable mit Periodischer Buchug
        /// </summary>
        /// <param name="Value">Periodische Buchung</param>
        /// <returns>Datatable</returns>
        private DataTable ToDataTable(Model.RegularBooking Value)
        {
            // On success the table always holds exactly one row, so the Rows.Count checks in the
            // single-booking Insert overloads pass whenever this method returns.
            try
            {
                DataTable lDataTable = new DataTable();
                DataRow lDataRow = lDataTable.NewRow();
                lDataTable.Rows.Add(lDataRow);
                FillDataRow(Value, ref lDataRow);
                return lDataTable;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[ToDataTable]", ex);
            }
        }
        /// <summary>
        /// Befüllt eine Datenreihe mit passenden Werten
        /// </summary>
        /// <param name="Value">Periodische Buchung</param>
        /// <param name="DataRow">Datenreihe</param>
        private bool FillDataRow(Model.RegularBooking Value, ref DataRow DataRow)
        {
            // Each column is added only when the table lacks it, so the first call fixes the
            // schema and later calls on the same table only set values. The column types decide
            // what the row accepts; for example, Interval is typed as the IntervallTypes enum. A
            // null Value throws at the first property access and is wrapped below.
            try
            {
                // No ID column is created here, yet Insert reads an ID column from this table
                // after TableManager.InsertLine. That column is therefore filled by the insert
                // call, not by this method.
                if (!DataRow.Table.Columns.Contains("Purpose")) DataRow.Table.Columns.Add("Purpose", typeof(string));
                if (!DataRow.Table.Columns.Contains("Amount")) DataRow.Table.Columns.Add("Amount", typeof(decimal));
                if (!DataRow.Table.Columns.Contains("Kind")) DataRow.Table.Columns.Add("Kind", typeof(string));
                if (!DataRow.Table.Columns.Contains("Notice")) DataRow.Table.Columns.Add("Notice", typeof(string));
                if (!DataRow.Table.Columns.Contains("UserID")) DataRow.Table.Columns.Add("UserID", typeof(int));
                if (!DataRow.Table.Columns.Contains("CategoryName")) DataRow.Table.Columns.Add("CategoryName", typeof(string));
                if (!DataRow.Table.Columns.Contains("CategoryID")) DataRow.Table.Columns.Add("CategoryID", typeof(int));
                if (!DataRow.Table.Columns.Contains("ReverseBook")) DataRow.Table.Columns.Add("ReverseBook", typeof(bool));
                if (!DataRow.Table.Columns.Contains("Interval")) DataRow.Table.Columns.Add("Interval", typeof(Model.RegularBooking.IntervallTypes));
                if (!DataRow.Table.Columns.Contains("IntervalDate")) DataRow.Table.Columns.Add("IntervalDate", typeof(string));
                if (!DataRow.Table.Columns.Contains("IsInterval")) DataRow.Table.Columns.Add("IsInterval", typeof(bool));
                if (!DataRow.Table.Columns.Contains("StartDate")) DataRow.Table.Columns.Add("StartDate", typeof(DateTime));
                if (!DataRow.Table.Columns.Contains("EndDate")) DataRow.Table.Columns.Add("EndDate", typeof(DateTime));
                if (!DataRow.Table.Columns.Contains("BankAccountID")) DataRow.Table.Columns.Add("BankAccountID", typeof(int));
                if (!DataRow.Table.Columns.Contains("DocumentID")) DataRow.Table.Columns.Add("DocumentID", typeof(int));
                if (!DataRow.Table.Columns.Contains("IsOpenEnd")) DataRow.Table.Columns.Add("IsOpenEnd", typeof(bool));
                if (!DataRow.Table.Columns.Contains("IsOffsetBooking")) DataRow.Table.Columns.Add("IsOffsetBooking", typeof(bool));
                if (!DataRow.Table.Columns.Contains("OffsetBankAccountID")) DataRow.Table.Columns.Add("OffsetBankAccountID", typeof(int));

                DataRow["Purpose"] = Value.Purpose;
                DataRow["IsOffsetBooking"] = Value.IsOffsetBooking;
                DataRow["IsOpenEnd"] = Value.IsOpenEnd;
                DataRow["DocumentID"] = Value.DocumentID;
                DataRow["EndDate"] = Value.EndDate;
                DataRow["StartDate"] = Value.StartDate;
                // The model properties are spelled with a double l and the columns with one;
                // ToRegularBooking and ToUpdateValues use the same column names.
                DataRow["IsInterval"] = Value.IsIntervall;
                DataRow["IntervalDate"] = Value.IntervallDate;
                DataRow["Interval"] = Value.Intervall;
                DataRow["ReverseBook"] = Value.ReverseBook;
                DataRow["Notice"] = Value.Notice;
                DataRow["Kind"] = Value.Kind;
                DataRow["Amount"] = Value.Amount;
                // A missing reference is stored as ID 0, and a missing category also gets an empty
                // name. On reading, ID 0 finds no match and ToRegularBooking falls back to the
                // stored CategoryName for the category.
                DataRow["CategoryID"] = Value.Category == null ? 0 : Value.Category.ID;
                DataRow["CategoryName"] = Value.Category == null ? "" : Value.Category.Name;
                DataRow["UserID"] = Value.User == null ? 0 : Value.User.ID;
                DataRow["BankAccountID"] = Value.BankAccount == null ? 0 : Value.BankAccount.ID;
                DataRow["OffsetBankAccountID"] = Value.OffsetBankAccount == null ? 0 : Value.OffsetBankAccount.ID;
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Function[FillDataRow]", ex);
            }
        }
        /// <summary>
        /// Liefert eine Liste mit umgerechneten Werten für Periodische Buchungen
        /// </summary>
        /// <param name="Table">Tabelle mit Werten für Periodische Buchungen</param>
        /// <returns>Liste der Periodischen Buchungen</returns>
        private List<Model.RegularBooking> ToRegularBooking(DataTable Table)
        {
            try
            {
                // All bank accounts, users, categories, tags and booking-type tag relations are
                // loaded once per call, and every row is matched against these lists in memory. A
                // call for a single row, as in GetSingleContent, still performs all five reads.
                List<Model.RegularBooking> lRegularBookings = new List<Model.RegularBooking>();
                List<Model.BankAccount> BankAccounts = IUnityContainer.Resolve<IBankAccount>().GetAll();
                List<Model.User> Users = IUnityContainer.Resolve<IUser>().GetAll();
                List<Model.Category> Categories = IUnityContainer.Resolve<ICategory>().GetAll();
                List<Model.Tag> Tags = IUnityContainer.Resolve<ITag>().GetAll();
                // Only relations of the RegularBooking item type are fetched, so AssociatedItemID
                // below is compared only against booking IDs and never against IDs of other item
                // kinds.
                List<Model.TagRelation> TagRelations = IUnityContainer.Resolve<ITagRelation>().GetAll(Model.TagRelation.EAssociatedItemType.RegularBooking);

                foreach (DataRow lDataRow in Table.Rows)
                {
                    Model.RegularBooking lRegularBooking = new Model.RegularBooking();
                    lRegularBooking.ID = GetRowValueInt(Table, "ID", lDataRow);
                    lRegularBooking.Amount = GetRowValueDec(Table, "Amount", lDataRow);
                    lRegularBooking.Kind = GetRowValueStr(Table, "Kind", lDataRow);
                    lRegularBooking.Purpose = GetRowValueStr(Table, "Purpose", lDataRow);
                    lRegularBooking.Notice = GetRowValueStr(Table, "Notice", lDataRow);
                    lRegularBooking.ReverseBook = GetRowValueBool(Table, "ReverseBook", lDataRow);
                    // The stored value is read as an int and cast to the enum. A C# enum cast
                    // accepts any int, so a number outside the defined members passes through
                    // unchanged.
                    lRegularBooking.Intervall = (Model.RegularBooking.IntervallTypes)GetRowValueInt(Table, "Interval", lDataRow);
                    lRegularBooking.IntervallDate = GetRowValueStr(Table, "IntervalDate", lDataRow);
                    lRegularBooking.IsIntervall = GetRowValueBool(Table, "IsInterval", lDataRow);
                    lRegularBooking.StartDate = GetRowValueDate(Table, "StartDate", lDataRow, DateTime.Now);
                    lRegularBooking.EndDate = GetRowValueDate(Table, "EndDate", lDataRow, DateTime.Now);
                    lRegularBooking.DocumentID = GetRowValueInt(Table, "DocumentID", lDataRow);
                    lRegularBooking.IsOpenEnd = GetRowValueBool(Table, "IsOpenEnd", lDataRow);
                    lRegularBooking.IsOffsetBooking = GetRowValueBool(Table, "IsOffsetBooking", lDataRow);

                    #region ..Resolve BankAccount.......
                    int BankAccountID = GetRowValueInt(Table, "BankAccountID", lDataRow);
                    // If the list is null or empty, BankAccount keeps whatever the model
                    // constructor set. Otherwise Find returns the first account with that ID, or
                    // null when none matches; for example, an ID of 0 written for a booking
                    // without an account gives null.
                    if (BankAccounts != null && BankAccounts.Count > 0) lRegularBooking.BankAccount = BankAccounts.Find(lBankAccount => { return lBankAccount.ID == BankAccountID; });
                    #endregion

                    #region ..Resolve BankAccount (OffsetBooking).......
                    int OffsetBankAccountID = GetRowValueInt(Table, "OffsetBankAccountID", lDataRow);
                    // The offset account is looked up in the same account list with the same
                    // rules, so it may resolve to the same object as BankAccount when both IDs are
                    // equal.
                    if (BankAccounts != null && BankAccounts.Count > 0) lRegularBooking.OffsetBankAccount = BankAccounts.Find(lBankAccount => { return lBankAccount.ID == OffsetBankAccountID; });
                    #endregion

                    #region ..Resolve User..............


                    int UserID = GetRowValueInt(Table, "UserID", lDataRow);
                    // Same lookup rule as the accounts: no match leaves User null, and a null or
                    // empty user list leaves the constructor value.
                    if (Users != null && Users.Count > 0) lRegularBooking.User = Users.Find(lUser => { return lUser.ID == UserID; });
                    #endregion

                    #region ..Resolve Category..........
                    int CategoryID = GetRowValueInt(Table, "CategoryID", lDataRow);
                    if (Categories != null && Categories.Count > 0) lRegularBooking.Category = Categories.Find(lCategory => { return lCategory.ID == CategoryID; });

                    // Unlike the other references, an unresolved category is replaced with a
                    // placeholder (ID 0, ParentID -1, the stored name), so Category is not null
                    // after this block. For example, CategoryID 0 with CategoryName "Rent" gives a
                    // placeholder named "Rent".
                    if (lRegularBooking.Category == null)
                    {
                        string CategoryName = GetRowValueStr(Table, "CategoryName", lDataRow);
                        lRegularBooking.Category = new Model.Category() { ID = 0, ParentID = -1, Name = CategoryName };
                    }
                    #endregion

                    #region ..Resolve Tags...............

                    if (TagRelations != null && Tags != null)
                    {
                        // Every relation that points at this booking's ID adds a new Tag built
                        // from the matching entry in Tags, not the shared instance. A relation
                        // whose tag no longer exists is skipped, and two relations to the same tag
                        // add it twice.
                        TagRelations.FindAll(lTagRelation => lTagRelation.AssociatedItemID == lRegularBooking.ID).ForEach(
                                             lTagRelation =>
                                             {
                                                 Model.Tag lTag = Tags.Find(lTag1 => lTag1.ID.Equals(lTagRelation.TagID));
                                                 if (lTag != null)
                                                 {
                                                     lRegularBooking.Tags.Add(new Model.Tag(lTag));
                                                 }
                                             });
                    }
                    #endregion

                    // The flag is cleared only after all properties are assigned, so a booking
                    // returned from a read starts out unchanged whatever the assignments above did
                    // to it.
                    lRegularBooking.IsChanged = false;
                    lRegularBookings.Add(lRegularBooking);
                }

                return lRegularBookings;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [ToRegularBooking]", ex);
            }
        }

        /// <summary>
        /// Produces one UpdateValue that lists every column except ID, with the same null-to-0 and
        /// empty-name rules as FillDataRow. Where is left unset; Update sets it afterwards.
        /// </summary>
        private UpdateValue ToUpdateValues(Model.RegularBooking RegularBooking)
        {
            try
            {
                // Content = { ... } is a collection initializer, so it calls Add on the Content
                // collection that UpdateValue already holds instead of assigning a new one.
                return new UpdateValue
                {
                    Content =
                        {
                            new UpdateValue.Value{NewValue = RegularBooking.Purpose , Column = "Purpose"},
                            new UpdateValue.Value{NewValue = RegularBooking.Amount , Column = "Amount"},
                            new UpdateValue.Value{NewValue = RegularBooking.Kind , Column = "Kind"},
                            new UpdateValue.Value{NewValue = RegularBooking.Notice , Column = "Notice"},
                            new UpdateValue.Value{NewValue = RegularBooking.ReverseBook , Column = "ReverseBook"},
                            new UpdateValue.Value{NewValue = RegularBooking.Intervall , Column = "Interval"},
                            new UpdateValue.Value{NewValue = RegularBooking.IntervallDate , Column = "IntervalDate"},
                            new UpdateValue.Value{NewValue = RegularBooking.IsIntervall , Column = "IsInterval"},
                            new UpdateValue.Value{NewValue = RegularBooking.StartDate , Column = "StartDate"},
                            new UpdateValue.Value{NewValue = RegularBooking.EndDate , Column = "EndDate"},
                            new UpdateValue.Value{NewValue = RegularBooking.DocumentID , Column = "DocumentID"},
                            new UpdateValue.Value{NewValue = RegularBooking.IsOpenEnd , Column = "IsOpenEnd"},
                            new UpdateValue.Value{NewValue = RegularBooking.IsOffsetBooking , Column = "IsOffsetBooking"},
                            
                            new UpdateValue.Value{Column ="CategoryName", NewValue= RegularBooking.Category==null ? "" : RegularBooking.Category.Name},
                            new UpdateValue.Value{Column ="CategoryID", NewValue= RegularBooking.Category==null ? 0 : RegularBooking.Category.ID},
                            new UpdateValue.Value{Column ="BankAccountID", NewValue= RegularBooking.BankAccount==null ? 0 : RegularBooking.BankAccount.ID},
                            new UpdateValue.Value{Column ="OffsetBankAccountID", NewValue= RegularBooking.OffsetBankAccount==null ? 0 : RegularBooking.OffsetBankAccount.ID},
                            new UpdateValue.Value{Column ="UserID", NewValue= RegularBooking.User==null ? 0 : RegularBooking.User.ID}
                        }
                };
            }
            catch (Exception ex)
            {
                // Conversion errors are wrapped with the function name, just like the other
                // mapping helpers in this class.
                throw new Exception("Function[ToUpdateValues]", ex);
            }
        }

        #endregion

        #endregion

        #region ..destruction & teardown.....
        #endregion

        #region ..properties & indexers......
        #endregion

        #region ..methods................

        /// <summary>
        /// liest alle periodischen Buchungen
        /// </summary>
        /// <param name="User">Benutzer</param>
        /// <returns>Liste der Buchungen</returns>
        public List<Model.RegularBooking> GetAll(Model.User User)
        {
            try
            {
                // The empty list is returned as is when the query finds no rows, so callers get an
                // empty list rather than null in that case.
                List<Model.RegularBooking> lRegularBookings = new List<Model.RegularBooking>();

                // The user's ID is formatted into the SQL text as a quoted value. A null User
                // throws here and is wrapped below.
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where UserID='{1}'", DatabaseInfo.TN_RegularBookings, User.ID));

                // Skipping the conversion on an empty result avoids the five lookup reads in
                // ToRegularBooking.
                if (lDataSet.Tables[0].Rows.Count > 0)
                {
                    lRegularBookings = ToRegularBooking(lDataSet.Tables[0]);
                }

                return lRegularBookings;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [GetAll(User)]", ex);
            }
        }

        /// <summary>
        /// liest alle Informationen zu genau einer periodischen Buchung
        /// </summary>
        /// <param name="UserID">ID des Mandanten</param>
        /// <param name="ID">ID der Buchung</param>
        /// <returns>Einzelnen Periodische Buchung, sofern gefunden, ansonsten Default-Konstruktor</returns>
        public Model.RegularBooking GetSingleContent(int UserID, int ID)
        {
            try
            {
                // Returned unchanged when no row matches, so callers cannot detect "not found" by
                // testing for null.
                Model.RegularBooking lRegularBooking = new Model.RegularBooking();
                // This Table object is only used to supply the table name for the query text.
                var Table = new Table { Name = DatabaseInfo.TN_RegularBookings };

                DataTable lDataTable = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where UserID='{1}' And ID = {2}", Table.Name, UserID, ID)).Tables[0];

                if (lDataTable.Rows.Count > 0)
                {
                    var Buchung = ToRegularBooking(lDataTable);
                    // ToRegularBooking yields one booking per row. If several rows match, only the
                    // first one is returned.
                    if (Buchung != null && Buchung.Count > 0)
                    {
                        lRegularBooking = Buchung[0];
                    }
                }
                return lRegularBooking;
            }
            catch (Exception ex)
            {
                throw new Exception("Function [GetSingleContent]", ex);
            }
        }

        /// <summary>
        /// Fügt mehrere periodische Buchungen ein
        /// </summary>
        /// <param name="RegularBookings">liste periodischer Buchungen</param>
        /// <returns>true, sofern mind. EINE periodische Buchung eingefügt wird</returns>
        public bool Insert(List<Model.RegularBooking> RegularBookings)
        {
            try
            {
                // A null or empty list writes nothing and still reports success.
                if (RegularBookings == null) return true;
                if (RegularBookings.Count <= 0) return true;
                DataTable lDataTable = ToDataTable(RegularBookings);
                if (lDataTable.Rows.Count <= 0) return true;

                // All rows go to the database in a single InsertLine call, which writes each new
                // database ID into its row; the rows are in the order of the bookings.
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, lDataTable)) return false;
                // Example: for bookings [A, B] whose rows come back with IDs 17 and 18, A.ID
                // becomes 17 and B.ID becomes 18. A row whose ID is DBNull makes Convert.ToInt32
                // throw.
                for (int i = 0; i < RegularBookings.Count; i++) RegularBookings[i].ID = Convert.ToInt32(lDataTable.Rows[i]["ID"]);

                #region ..reset status............
                // The flags are cleared before the tag relations are saved. If a later tag save
                // fails, the method returns false, but the rows are already inserted and their
                // flags already cleared.
                RegularBookings.ForEach(lRegularBooking => lRegularBooking.IsChanged = false);
                #endregion

                foreach (var lRegularBooking in RegularBookings)
                {
                    // The new IDs were assigned to the bookings above, so the tag links use the
                    // database ID of each booking.
                    if (!SaveTagRelations(lRegularBooking.ID, Model.TagRelation.EAssociatedItemType.RegularBooking, lRegularBooking.Tags)) return false;
                }

                return true;
            }
            catch
            {
                // A bare throw rethrows with the stack trace intact; unlike the conversion
                // helpers, these public methods do not wrap their errors.
                throw;
            }
        }

        /// <summary>
        /// Fügt eine periodische Buchung ein, und übergibt ggf. die DB-ID
        /// </summary>
        /// <param name="RegularBooking">Periodische Buchung</param>
        /// <param name="NewID">Neue ID der Buchung</param>
        /// <returns>true, sofern die Buchung eingefügt wird</returns>
        public bool Insert(Model.RegularBooking RegularBooking, ref int NewID)
        {
            try
            {
                // A null booking writes nothing, reports success and leaves NewID unchanged.
                if (RegularBooking == null) return true;
                DataTable lDataTable = ToDataTable(RegularBooking);
                if (lDataTable.Rows.Count <= 0) return true;

                // InsertLine stores the generated ID in NewID. That ID is copied to the booking
                // before the tag relations are saved, because they are keyed on it.
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, lDataTable, ref NewID))
                {
                    return false;
                }

                RegularBooking.ID = NewID;
                RegularBooking.IsChanged = false;

                return SaveTagRelations(RegularBooking.ID, Model.TagRelation.EAssociatedItemType.RegularBooking, RegularBooking.Tags);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Fügt eine periodische Buchung ein
        /// </summary>
        /// <param name="RegularBooking">Periodische Buchung</param>
        /// <returns>true, sofern die Buchung eingefügt wird</returns>
        public bool Insert(Model.RegularBooking RegularBooking)
        {
            try
            {
                if (RegularBooking == null) return true;
                DataTable lDataTable = ToDataTable(RegularBooking);
                if (lDataTable.Rows.Count <= 0) return true;

                // Same steps as the ref overload, but the ID goes into a local; callers read it
                // from RegularBooking.ID afterwards.
                int newID = 0;

                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, lDataTable, ref newID))
                {
                    return false;
                }

                RegularBooking.ID = newID;
                RegularBooking.IsChanged = false;

                return SaveTagRelations(RegularBooking.ID, Model.TagRelation.EAssociatedItemType.RegularBooking, RegularBooking.Tags);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Löscht Periodische Buchung(en) aus der Datenbank
        /// </summary>
        /// <param name="Where">WHERE-Bedingung</param>
        /// <returns>true, sofern mind. 1 Eintrag gelöscht wird</returns>
        public bool Delete(string Where)
        {
            try
            {
                // The same condition is passed through CreateWhereQuery for this SELECT, while
                // DeleteLine below receives Where unchanged.
                DataSet lDataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} {1}", DatabaseInfo.TN_RegularBookings, CreateWhereQuery(Where, true)));
                List<Model.RegularBooking> lRegularBookings = ToRegularBooking(lDataSet.Tables[0]);

                if (lRegularBookings != null)
                {
                    // Tag relations are deleted booking by booking before the rows. The first
                    // failure throws and stops the loop, so tags of earlier bookings are already
                    // gone while no rows have been deleted; the catch then wraps the error.
                    lRegularBookings.ForEach(lRegularBooking =>
                    {
                        if (!IUnityContainer.Resolve<Main>().TagRelation.Delete(lRegularBooking))
                        {
                            throw new Exception(string.Format("Could not delete all tags for booking [{0}]", lRegularBooking.ID.ToString()));
                        }
                    });
                }


                // The result of DeleteLine is returned directly; whether it means "at least one
                // row removed" depends on TableManager.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, Where);
            }
            catch (Exception ex)
            {
                throw new Exception("Function [Delete]", ex);
            }
        }

        /// <summary>
        /// Überschreibt die Periodische Buchung
        /// </summary>
        /// <param name="RegularBooking">Periodische Buchung</param>
        /// <returns>true, sofern eingetragen</returns>
        public bool Update(Model.RegularBooking RegularBooking)
        {
            try
            {
                // A null booking returns false here, while the Insert overloads report true for
                // null.
                if (RegularBooking == null)
                {
                    return false;
                }

                UpdateValue lUpdateValue = ToUpdateValues(RegularBooking);
                if (lUpdateValue == null)
                {
                    return false;
                }

                // The row is matched by ID alone, with no UserID condition. For example, a booking
                // with ID 42 gives "ID = 42", so the booking must already carry its database ID.
                lUpdateValue.Where = string.Format("ID = {0}", RegularBooking.ID);

                // A one-element list is passed because UpdateLine takes a list of UpdateValue
                // entries.
                if (!TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, new List<UpdateValue> { lUpdateValue }))
                    return false;

                RegularBooking.IsChanged = false;

                // Tags are saved after the row update. A false result can therefore mean that the
                // row was updated but its tag relations were not.
                return SaveTagRelations(RegularBooking.ID, Model.TagRelation.EAssociatedItemType.RegularBooking, RegularBooking.Tags);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Updatet eine Eigenschaft in der Datenbank
        /// </summary>
        /// <param name="ColumnName">Name der Spalte</param>
        /// <param name="NewValue">neuer Wert der Spalte</param>
        /// <param name="Where">Where-Bedingung</param>
        /// <returns>true, sofern geupdated wird</returns>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                // A null NewValue is rejected, so this method cannot set a column to NULL. An
                // empty Where is also rejected, so it cannot update the whole table without a
                // condition.
                if (NewValue == null || string.IsNullOrEmpty(ColumnName) || string.IsNullOrEmpty(Where)) return false;
                UpdateValue lUpdateValue = new UpdateValue();
                // The column name is passed through unchecked. Unlike Update, this method neither
                // clears IsChanged nor touches tag relations.
                lUpdateValue.Content.Add(new UpdateValue.Value { Column = ColumnName, NewValue = NewValue });
                lUpdateValue.Where = Where;

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, new List<UpdateValue> { lUpdateValue });
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Updatet Eigenschaften in der Datenbank
        /// </summary>
        /// <param name="KeyValueCollection">mehrere Key-Values mit den entsprechenden Werten</param>
        /// <param name="Where">Where-Bedingung</param>
        /// <returns>true, sofern geupdated wird</returns>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                // An empty dictionary or an empty condition returns false without calling the
                // database.
                if (KeyValueCollection == null || KeyValueCollection.Keys.Count() <= 0 || string.IsNullOrEmpty(Where)) return false;

                UpdateValue lUpdateValue = new UpdateValue();
                // One value is added per key, in the dictionary's enumeration order. Null values
                // are accepted here, unlike in UpdateColumn.
                foreach (string ColumnName in KeyValueCollection.Keys)
                {
                    lUpdateValue.Content.Add(new UpdateValue.Value { Column = ColumnName, NewValue = KeyValueCollection[ColumnName] });
                }
                lUpdateValue.Where = Where;

                // All columns go into a single UpdateValue, so they are written together under the
                // one Where condition.
                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_RegularBookings }, new List<UpdateValue> { lUpdateValue });
            }
            catch (Exception)
            {
                throw;
            }
        }
        #endregion
    }
}
