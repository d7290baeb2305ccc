/*
 * Reads and writes rows of the bookings table and converts them to Model.Booking objects and back.
 * Reads build an SQL query, fetch a DataSet through TableManager and pass its first table to
 * ToBooking. ToBooking resolves bank accounts, users, categories, split entries and tags from
 * their own controllers, and can hide bookings marked as deleted through a regular booking. Writes
 * go the other way: FillDataRow maps a booking onto a DataRow and assigns a per-year UniqueID from
 * a counter in the database info store, then TableManager inserts or updates the rows. Once the
 * booking ID is known, split entries and tag relations are saved and a journal event is raised per
 * affected booking.
 */
using Finanzmanager.Contracts.Database;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.Practices.Unity;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using Finanzmanager.Contracts.Publictypes.Database;
using System.Threading.Tasks;
using Finanzmanager.Model.Base;
using System.Linq.Expressions;

namespace Finanzmanager.DataAccess.Controller.Table
{
    using Table = Finanzmanager.Contracts.Publictypes.Database.Table;
    /// <summary>
    /// Booking controller behind IBooking. It holds no fields of its own, so every collaborator
    /// (IDatabase, IBankAccount, IUser, Main and the rest) is resolved from the Unity container at
    /// the moment a method needs it.
    /// </summary>
    public class Booking : ControllerBase, IBooking
    {
        #region Constructor

        /// <summary>
        /// Only hands the container to ControllerBase; nothing else is set up, so the instance is
        /// usable right after construction.
        /// </summary>
        public Booking(IUnityContainer Unity) : base(Unity)
        {
        }

        #endregion Constructor

        #region Private methods

        /// <summary>
        /// Loads every booking whose Date falls in the given year, ordered by date ascending, and
        /// maps it with full detail. The year is matched against the text that SQLite's
        /// strftime('%Y', ...) yields, so Year must look like "2024". A null Year becomes an empty
        /// string and matches no row.
        /// </summary>
        private List<Model.Booking> GetFullContentYear(string Year, bool IncludeDeletedRegular)
        {
            try
            {
                // Single quotes in Year are doubled so the value stays inside the quoted SQL
                // literal.
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} WHERE strftime('%Y', [Date]) = '{1}' Order By [Date] ASC", DatabaseInfo.TN_Bookings, (Year ?? string.Empty).Replace("'", "''")));
                // Only labels the result table with the year; the mapping in ToBooking does not
                // depend on the table name.
                if (DataSet.Tables.Count > 0 && DataSet.Tables[0] != null)
                    DataSet.Tables[0].TableName = Year;
                // OnlyForBankAccountBalance is false here, so categories, split entries and tags
                // are all mapped.
                return this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, false);
            }
            catch (Exception ex) { throw new Exception("Function [GetFullContentYear].", ex); }
        }

        /// <summary>
        /// Produces the next booking number for the booking's year in the form NNNN/YYYY and stores
        /// the raised counter under "Bookings-Id#&lt;year&gt;" in the database info store. Every
        /// call advances and persists the counter, so calling it just to see the next number uses
        /// one up. Stepping is added on top of the usual +1.
        /// </summary>
        private string GetNextBookingUniqueId(Model.Booking Booking, int Stepping = 0)
        {
            try
            {
                // Stays empty unless one of the three sources below yields a value; each later
                // source is tried only while the value is still not numeric.
                string UniqueId = string.Empty;
                using (IDatabase Database = (IDatabase)IUnityContainer.Resolve(typeof(IDatabase)))
                {
                    // One counter per calendar year, e.g. "Bookings-Id#2024", so numbering
                    // restarts with each new year.
                    string KeyName = string.Format("{0}#{1}", "Bookings-Id", Booking.Date.Year.ToString());
                    if (Database.DatabaseInfoKeyExists(DatabaseInfo.Connection, KeyName))
                    {
                        // Whatever is stored is taken as text; a non-numeric value is treated the
                        // same as a missing counter by the check below.
                        UniqueId = Database.GetDatabaseInfoValue(DatabaseInfo.Connection, KeyName, "");
                    }

                    // No usable stored counter: the number of bookings already in that year
                    // becomes the base, so with 41 bookings in 2024 the next number is 42.
                    if (!Common.IsNumeric(UniqueId))
                    {
                        // hier die letzte ID in der Tabelle suchen, den wert aus der Datenbank kann
                        // dann z.b. überschrieben werden
                        DataSet DataSetLastBooking = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select Count(ID) From {0} WHERE strftime('%Y', [Date]) = '{1}'", DatabaseInfo.TN_Bookings, Booking.Date.Year));
                        // The count query yields a single row; all four checks must pass before
                        // its value is read.
                        if (DataSetLastBooking.Tables.Count > 0 && DataSetLastBooking.Tables[0] != null &&
                            DataSetLastBooking.Tables[0].Rows.Count > 0 && DataSetLastBooking.Tables[0].Rows[0] != null)
                        {
                            // The column is named after the expression Count(ID); -1 is the
                            // fallback, which the check below rejects so the next source is tried.
                            int LastID = GetRowValueInt(DataSetLastBooking.Tables[0], "Count(ID)", DataSetLastBooking.Tables[0].Rows[0], -1);
                            if (LastID >= 0)
                            {
                                UniqueId = LastID.ToString();
                            }
                        }
                    }

                    // Fallback derived from the date alone: for 15 March 2024 it is 15 * 3 + 2024
                    // = 2069, and after the +1 below the number becomes 2070/2024.
                    if (!Common.IsNumeric(UniqueId))
                    {
                        // last chance, means there is no bookings in table and no unique id number
                        UniqueId = Convert.ToString((Booking.Date.Day * Booking.Date.Month) + Booking.Date.Year);
                    }

                    // A base of 41 with Stepping 0 gives 42. The new value is written back before
                    // returning, so the next call starts from 42.
                    UniqueId = Convert.ToString(Convert.ToInt32(UniqueId) + 1 + Stepping);
                    Database.WriteDatabaseInfoValue(DatabaseInfo.Connection, KeyName, UniqueId);
                }
                // Pads to at least four digits: 42 becomes "0042/2024", while 12345 keeps all its
                // digits as "12345/2024".
                return string.Format("{0}/{1}", string.Format("{0:0000}", Convert.ToInt32(UniqueId)), Booking.Date.Year);
            }
            catch (Exception ex)
            {
                // Any failure, including a non-numeric value reaching Convert.ToInt32, is wrapped
                // so the caller sees which step failed.
                throw new Exception("Error while getting new [UniqueId].", ex);
            }
        }


        /// <summary>
        /// Maps each row of a bookings table to a Model.Booking. All lookup lists are loaded once
        /// up front and matched by ID in memory, so the cost is one load per related table, not one
        /// per row. In balance mode only the fields needed for balances are filled: no ID, notice,
        /// category, split entries or tags. With IncludeDeletedRegular false, rows linked to a
        /// regular booking whose booking was deleted are left out.
        /// </summary>
        private List<Model.Booking> ToBooking(DataTable Table, bool IncludeDeletedRegular, bool OnlyForBankAccountBalance = false)
        {
            // Names the current phase; it is appended to the exception message so a failure tells
            // which load or which row index broke.
            string Step = "";
            try
            {
                List<Model.Booking> Values = new List<Model.Booking>();

                Step = "loading bank accounts ...";
                List<Finanzmanager.Model.BankAccount> BankAccounts = ((IBankAccount)IUnityContainer.Resolve(typeof(IBankAccount))).GetAll();

                Step = "loading user ...";
                List<Model.User> Users = ((IUser)IUnityContainer.Resolve(typeof(IUser))).GetAll();

                Step = "loading categories ...";
                // In balance mode the category, split entry, tag and tag relation lists stay null,
                // and the null checks further down then skip those parts.
                List<Model.Category> Categories = (!OnlyForBankAccountBalance ? ((ICategory)IUnityContainer.Resolve(typeof(ICategory))).GetAll() : null);

                Step = "loading bank accounts ...";
                List<Model.SplitBookingEntry> SplitEntries = (!OnlyForBankAccountBalance ?((ISplitBookingEntry)IUnityContainer.Resolve(typeof(ISplitBookingEntry))).GetAll() : null);

                Step = "loading tags ...";
                List<Model.Tag> Tags = (!OnlyForBankAccountBalance ? ((ITag)IUnityContainer.Resolve(typeof(ITag))).GetAll(): null);

                Step = "loading tag - bookings relation ...";
                List<Model.TagRelation> TagRelations = (!OnlyForBankAccountBalance ? ((ITagRelation)IUnityContainer.Resolve(typeof(ITagRelation))).GetAll(Model.TagRelation.EAssociatedItemType.Booking) : null);

                // Delete regular out of the result
                List<Model.RegularBookingBooking> RegularBooingBookings = !IncludeDeletedRegular? ((Main)IUnityContainer.Resolve(typeof(Main))).RegularBookingBooking.GetAll() : new List<Model.RegularBookingBooking>();
                // Keeps only relation entries flagged BookingHasBeenDeleted; their BookingID
                // values are the rows to skip. When IncludeDeletedRegular is true the list starts
                // empty, so nothing is skipped.
                RegularBooingBookings = RegularBooingBookings.FindAll(value => value.BookingHasBeenDeleted); 

                foreach (DataRow Row in Table.Rows)
                {
                    // The per-row lookup only runs when there is at least one deleted relation to
                    // compare against.
                    if (!IncludeDeletedRegular && RegularBooingBookings != null && RegularBooingBookings.Count > 0)
                    {
                        // The ID column is read here even in balance mode, which is why the
                        // balance query in GetAll(User, ...) still selects [ID].
                        int CurrentID = GetRowValueInt(Table, "ID", Row, 0);
                        if (RegularBooingBookings.FirstOrDefault(value => value.BookingID.Equals(CurrentID)) != null)
                        {
                            // takes part in [RegularBooingBookings] therefore its deleted, skip this item
                            continue;
                        }
                    }

                    Model.Booking Value = new Model.Booking();

                    // Set per row so that an exception names the index of the row being parsed.
                    Step = "parsing data row " + Table.Rows.IndexOf(Row).ToString();
                    Value.Purpose = GetRowValueStr(Table, "Purpose", Row, "");
                    // A missing date falls back to 1 January of year 1, the same date as
                    // DateTime.MinValue.
                    Value.Date = GetRowValueDate(Table, "Date", Row, new DateTime(1, 1, 1));
                    Value.Amount = GetRowValueDec(Table, "Amount", Row, 0);
                    Value.Kind = GetRowValueStr(Table, "Kind", Row, "");
                    Value.IsOffsetBooking = GetRowValueBool(Table, "IsOffsetBooking", Row, false);
                    Value.UniqueID = GetRowValueStr(Table, "UniqueID", Row, "");

                    // bank account
                    int BankAccountID = GetRowValueInt(Table, "BankAccountID", Row, 0);
                    // References are resolved by ID. An ID with no match, such as 0, leaves the
                    // property null because List.Find returns the default value.
                    if (BankAccounts != null && BankAccounts.Count > 0)
                        Value.BankAccount = BankAccounts.Find(lBankAccount => lBankAccount.ID == BankAccountID);
                   
                    // user
                    int UserID = GetRowValueInt(Table, "UserID", Row, 0);
                    if (Users != null && Users.Count > 0)
                        Value.User = Users.Find(lUser => lUser.ID == UserID);

                    // Value.ID is only assigned inside this block, so bookings loaded in balance
                    // mode keep the model's default ID.
                    if (!OnlyForBankAccountBalance)
                    {
                        Value.ID = GetRowValueInt(Table, "ID", Row, 0);
                        Value.Notice = GetRowValueStr(Table, "Notice", Row, "");
                        Value.RegularBookingID = GetRowValueInt(Table, "RegularBookingID", Row, 0);
                        Value.DocumentID = GetRowValueInt(Table, "DocumentID", Row, 0);
                        Value.OffsetBookingID = GetRowValueInt(Table, "OffsetBookingID", Row, 0);

                        // bank account
                        int OffsetBankAccountID = GetRowValueInt(Table, "OffsetBankAccountID", Row, 0);
                        if (BankAccounts != null && BankAccounts.Count > 0)
                            Value.OffsetBankAccount = BankAccounts.Find(lBankAccount => lBankAccount.ID == OffsetBankAccountID);

                        // category
                        int CategoryID = GetRowValueInt(Table, "CategoryID", Row, 0);
                        if (Categories != null && Categories.Count > 0)
                        {
                            Value.Category = Categories.Find(lCategory => lCategory.ID == CategoryID);
                        }
                        // A missing category, or one with ID 0, is replaced by a placeholder with
                        // ID 0 and ParentID -1 named from the row's CategoryName column, so
                        // Category is never null in full mode.
                        if(Value.Category == null || Value.Category.ID.Equals(0))
                        {
                            // 0 means no cagetory
                            string CategoryName = GetRowValueStr(Table, "CategoryName", Row, "");
                            Value.Category = new Model.Category() { ID = 0, ParentID = -1, Name = CategoryName };
                        }

                        // split entries
                        if (GetRowValueBool(Table, "IsSplitBooking", Row, false))
                        {
                            Value.IsSplitBooking = true;
                            if (Value.IsSplitBooking && SplitEntries != null)
                            {
                                // Entries are picked from the preloaded list by BookingID, which
                                // relies on Value.ID having been read above.
                                Value.SplitEntries = SplitEntries.FindAll(lSpitBookingEntry => lSpitBookingEntry.BookingID == Value.ID);
                                // Replaces whatever category was chosen above with a synthetic
                                // one, ID -2 and ParentID -3, whose name comes from the language
                                // table with "Splittbuchung" as default.
                                Value.Category = new Model.Category() { ID = -2, ParentID = -3, Name = GetLanguageValue("Global", "SplitBookingCategoryLabel", "Splittbuchung") };
                                
                                // Each entry takes the booking's Kind and a back reference to this
                                // booking object.
                                Value.SplitEntries.ForEach(lSpitBookingEntry =>
                                {
                                    lSpitBookingEntry.Kind = Value.Kind;
                                    lSpitBookingEntry.Booking = Value;
                                });
                            }
                        }
                    }

                    // tags
                    if (TagRelations != null && Tags != null)
                    {
                        // Only relations whose AssociatedItemID equals this booking's ID are used.
                        // Each matching tag is added as a copy made by the Model.Tag constructor,
                        // and relations pointing at an unknown tag are ignored.
                        TagRelations.FindAll(lTagRelation => lTagRelation.AssociatedItemID == Value.ID).ForEach(lTagRelation =>
                        {
                            Model.Tag tag = Tags.Find(lTag => lTag.ID.Equals(lTagRelation.TagID));
                            if (tag != null)
                            {
                                Value.Tags.Add(new Model.Tag(tag));
                            }
                        });
                    }

                    // Set after all property assignments, so a freshly loaded booking starts out
                    // as unchanged.
                    Value.IsChanged = false;
                    Values.Add(Value);
                }

                return Values;
            }
            catch (Exception ex) { throw new Exception("Function [ToBooking] - " + Step, ex); }
        }


        /// <summary>
        /// Builds a table with one row per booking, in list order. Each row is attached to the
        /// table first, and then FillDataRow adds any missing columns and fills in the values.
        /// HashGuidTable may be null, in which case no Guid-to-row map is kept.
        /// </summary>
        private DataTable ToMonthDataTable(List<Model.Booking> Values, ref Hashtable HashGuidTable)
        {
            try
            {
                DataTable DataTable = new DataTable();
                foreach (Model.Booking Value in Values)
                {
                    DataRow DataRow = DataTable.NewRow();
                    DataTable.Rows.Add(DataRow);
                    this.FillDataRow(Value, ref DataRow, HashGuidTable);
                }
                return DataTable;
            }
            catch (Exception ex) { throw new Exception("Function [ToMonthDataTable]", ex); }
        }

        /// <summary>
        /// Creates any missing columns on the row's table, then copies the booking's fields into
        /// the row. Columns are only created for the first row of a new table; later rows find them
        /// already present. Returns true or throws.
        /// </summary>
        private bool FillDataRow(Model.Booking Value, ref DataRow DataRow, Hashtable HashGuidTable)
        {
            try
            {
                // does diffrent on old databases
                if (!DataRow.Table.Columns.Contains("Date"))
                    DataRow.Table.Columns.Add("Date", typeof(DateTime));
                if (!DataRow.Table.Columns.Contains("Purpose"))
                    DataRow.Table.Columns.Add("Purpose", typeof(string));
                if (!DataRow.Table.Columns.Contains("Amount"))
                    DataRow.Table.Columns.Add("Amount", typeof(decimal));
                if (!DataRow.Table.Columns.Contains("CategoryName"))
                    DataRow.Table.Columns.Add("CategoryName", typeof(string));
                if (!DataRow.Table.Columns.Contains("CategoryID"))
                    DataRow.Table.Columns.Add("CategoryID", typeof(int));
                if (!DataRow.Table.Columns.Contains("Notice"))
                    DataRow.Table.Columns.Add("Notice", typeof(string));
                if (!DataRow.Table.Columns.Contains("Kind"))
                    DataRow.Table.Columns.Add("Kind", typeof(string));
                if (!DataRow.Table.Columns.Contains("UserID"))
                    DataRow.Table.Columns.Add("UserID", typeof(int));
                if (!DataRow.Table.Columns.Contains("OffsetBookingID"))
                    DataRow.Table.Columns.Add("OffsetBookingID", typeof(int));
                if (!DataRow.Table.Columns.Contains("IsOffsetBooking"))
                    DataRow.Table.Columns.Add("IsOffsetBooking", typeof(bool));
                if (!DataRow.Table.Columns.Contains("DocumentID"))
                    DataRow.Table.Columns.Add("DocumentID", typeof(int));
                if (!DataRow.Table.Columns.Contains("BankAccountID"))
                    DataRow.Table.Columns.Add("BankAccountID", typeof(int));
                if (!DataRow.Table.Columns.Contains("OffsetBankAccountID"))
                    DataRow.Table.Columns.Add("OffsetBankAccountID", typeof(int));
                if (!DataRow.Table.Columns.Contains("RegularBookingID"))
                    DataRow.Table.Columns.Add("RegularBookingID", typeof(int));
                if (!DataRow.Table.Columns.Contains("IsSplitBooking"))
                    DataRow.Table.Columns.Add("IsSplitBooking", typeof(bool));
                if (!DataRow.Table.Columns.Contains("UniqueID"))
                    DataRow.Table.Columns.Add("UniqueID", typeof(string));

                // Only the date part is stored; the time of day is dropped.
                DataRow["Date"] = Value.Date.Date;
                DataRow["Purpose"] = Value.Purpose;
                DataRow["Amount"] = Value.Amount;
                DataRow["Notice"] = Value.Notice;
                DataRow["Kind"] = Value.Kind;
                DataRow["OffsetBookingID"] = Value.OffsetBookingID;
                DataRow["IsOffsetBooking"] = Value.IsOffsetBooking;
                DataRow["IsSplitBooking"] = Value.IsSplitBooking;
                DataRow["DocumentID"] = Value.DocumentID;
                DataRow["RegularBookingID"] = Value.RegularBookingID;
                // An empty UniqueID is filled from GetNextBookingUniqueId, which advances the year
                // counter. The generated value goes into the row only, not back into the booking
                // object.
                DataRow["UniqueID"] = (string.IsNullOrEmpty(Value.UniqueID) ? this.GetNextBookingUniqueId(Value, 0) : Value.UniqueID);

                // Related objects are stored by ID, with 0 (and an empty category name) when the
                // reference is null.
                DataRow["CategoryID"] = (Value.Category == null ? 0 : Value.Category.ID);
                DataRow["CategoryName"] = (Value.Category == null ? "" : Value.Category.Name);
                DataRow["BankAccountID"] = (Value.BankAccount == null ? 0 : Value.BankAccount.ID);
                DataRow["OffsetBankAccountID"] = (Value.OffsetBankAccount == null ? 0 : Value.OffsetBankAccount.ID);
                DataRow["UserID"] = (Value.User == null ? 0 : Value.User.ID);

                //  Füge die Zeile im Hashtable mit der GUID als Key hinzu
                if (HashGuidTable != null)
                    HashGuidTable.Add(Value.Guid, DataRow);

                return true;
            }
            catch (Exception ex) { throw new Exception("Function[FillDataRow]", ex); }
        }

        #endregion Private methods


        #region Public methods

        /// <summary>
        /// Every booking of every user, oldest first, with full detail.
        /// </summary>
        public List<Model.Booking> GetAll(bool IncludeDeletedRegular = false)
        {
            try
            {
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Order By [Date] ASC ", DatabaseInfo.TN_Bookings));
                return this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, false);
            }
            catch (Exception ex) { throw new Exception("Function [GetAll].", ex); }
        }

        /// <summary>
        /// Where is inserted into the query as it stands, without the keyword WHERE, e.g. "ID=1".
        /// No ORDER BY is given, so rows come in whatever order the database returns. An empty
        /// result gives an empty list without calling ToBooking.
        /// </summary>
        public List<Model.Booking> GetAll(string Where, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = new List<Model.Booking>();
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where {1}", DatabaseInfo.TN_Bookings, Where));
                if (DataSet.Tables[0].Rows.Count > 0)
                {
                    Values = this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, false);
                }
                return Values;
            }
            catch (Exception ex) { throw new Exception("Function [GetAll(Where)].", ex); }
        }

        /// <summary>
        /// Returns null, not an empty list, for a missing user or a user ID of 0 or below. In
        /// balance mode only the columns listed below are read, and ToBooking skips everything
        /// else, which keeps the load small for balance calculations.
        /// </summary>
        public List<Model.Booking> GetAll(Model.User User, bool OnlyForBankAccountBalance = false, bool IncludeDeletedRegular = false)
        {
            try
            {
                if (User == null || (User != null && User.ID <= 0))
                {
                    return null;
                }

                string TSql = "";
                if (!OnlyForBankAccountBalance)
                {
                    TSql = string.Format("Select * From {0} WHERE UserID='{1}'", DatabaseInfo.TN_Bookings, User.ID);
                }
                else
                {
                    // ID und Datum und Betrag und Art nur werden nur für die Bankkontostandsberechung benötigt
                    TSql = string.Format("Select [ID], [Purpose], [Date], [Amount], [Kind], [BankAccountID], [UserID], [IsOffsetBooking] From {0} WHERE UserID='{1}'", DatabaseInfo.TN_Bookings, User.ID);
                }

                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, TSql);
                return this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, OnlyForBankAccountBalance);
            }
            catch (Exception ex) { throw new Exception("Function [GetAll(User, OnlyForBankAccounts)].", ex); }
        }


        /// <summary>
        /// With SourceValues given, that list is filtered in memory and no query runs; otherwise
        /// the year is loaded from the database first. Year must parse as an integer, since
        /// int.Parse runs for each booking checked.
        /// </summary>
        public List<Model.Booking> GetYearContent(string Year, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = new List<Model.Booking>();
                if (SourceValues != null)
                {
                    // SourceValues can span any period, so here the year filter does the whole
                    // selection.
                    Values = SourceValues.FindAll(lBooking => lBooking.Year == int.Parse(Year));
                }
                else
                {
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular).FindAll(lBooking => lBooking.Year == int.Parse(Year));
                }

                return Values;
            }
            catch { throw; }
        }

        /// <summary>
        /// Same as the year filter above, limited to bookings whose User has the given user's ID.
        /// Bookings without a user are dropped, and User must not be null.
        /// </summary>
        public List<Model.Booking> GetYearContent(string Year, Model.User User, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = new List<Model.Booking>();
                if (SourceValues != null)
                {
                    Values = SourceValues.FindAll(lBooking => lBooking.User != null && lBooking.User.ID == User.ID && lBooking.Year == int.Parse(Year));
                }
                else
                {
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular).FindAll(lBooking => lBooking.User != null && lBooking.User.ID == User.ID && lBooking.Year == int.Parse(Year));
                }

                return Values;
            }
            catch { throw; }
        }

        /// <summary>
        /// Several users: their IDs are collected first, and a booking is kept when its user's ID
        /// is among them. An empty Users list yields an empty result.
        /// </summary>
        public List<Model.Booking> GetYearContent(string Year, List<Model.User> Users, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = SourceValues;
                if (SourceValues == null)
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular);

                List<int> UserIds = new List<int>();
                Users.ForEach(lUser => { UserIds.Add(lUser.ID); });

                List<Model.Booking> Bookings = Values.FindAll(lBooking => lBooking.User != null && UserIds.Contains(lBooking.User.ID) && lBooking.Year == int.Parse(Year));

                return Bookings;
            }
            catch { throw; }
        }

        /// <summary>
        /// With SourceValues null, the whole year is loaded and then narrowed to the month in
        /// memory; Month is compared with each booking's Month value.
        /// </summary>
        public List<Model.Booking> GetMonthContent(string Year, byte Month, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = SourceValues;
                if (SourceValues == null)
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular);
                return Values.FindAll(lBooking => lBooking.Month == Month && lBooking.Year == int.Parse(Year));
            }
            catch { throw; }
        }

        /// <summary>
        /// Applies a user filter after the month filter. User must not be null, and bookings
        /// without a user are dropped.
        /// </summary>
        public List<Model.Booking> GetMonthContent(string Year, byte Month, Model.User User, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = SourceValues;
                if (SourceValues == null)
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular);
                Values = Values.FindAll(lBooking => lBooking.Month == Month && lBooking.Year == int.Parse(Year));
                return Values.FindAll(lBooking => lBooking.User != null && lBooking.User.ID == User.ID);
            }
            catch { throw; }
        }

        /// <summary>
        /// Multi-user variant: a booking is kept when its user's ID appears in the IDs collected
        /// from Users.
        /// </summary>
        public List<Model.Booking> GetMonthContent(string Year, byte Month, List<Model.User> Users, List<Model.Booking> SourceValues = null, bool IncludeDeletedRegular = false)
        {
            try
            {
                List<Model.Booking> Values = SourceValues;
                if (SourceValues == null)
                    Values = this.GetFullContentYear(Year, IncludeDeletedRegular);
                Values = Values.FindAll(lBooking => lBooking.Month == Month && lBooking.Year == int.Parse(Year));

                List<int> UserIds = new List<int>();
                Users.ForEach(lUser => { UserIds.Add(lUser.ID); });

                return Values.FindAll(lBooking => lBooking.User != null && UserIds.Contains(lBooking.User.ID));
            }
            catch { throw; }
        }

        /// <summary>
        /// Checks with one query whether the user has any booking from the first to the last day of
        /// the month. For Year "2024" and Month "2", DaysInMonth gives 29, so the range is 1 to 29
        /// February 2024. Parsing happens before the try block, so bad month or year text throws
        /// directly.
        /// </summary>
        public bool MonthHasBooking(string Month, string Year, int UserId)
        {
            DateTime FromDate = new DateTime(int.Parse(Year), int.Parse(Month), 1);
            DateTime ToDate = new DateTime(int.Parse(Year), int.Parse(Month), DateTime.DaysInMonth(int.Parse(Year), int.Parse(Month)));
            string TSql = string.Format("Select [ID] From {0} WHERE ([Date] BETWEEN '{1}' AND '{2}') AND UserID='{3}'", DatabaseInfo.TN_Bookings, GetDateForSql(FromDate), GetDateForSql(ToDate), UserId);
            try
            {
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, TSql);
                return (DataSet.Tables[0].Rows.Count > 0);
            }
            catch { throw; }
        }

        // Sucht per SQL in den Buchungen Datensätze mit entsprechendem Wert in der Spalte
        public Model.Booking Find(string ColumnName, object Value, bool IncludeDeletedRegular = false)
        {
            try
            {
                // Rejects an empty column name or a value whose text is empty or whitespace. The
                // check calls Value.ToString(), so Value must not be null.
                if (string.IsNullOrWhiteSpace(ColumnName) || string.IsNullOrWhiteSpace(Value.ToString()))
                {
                    throw new Exception("[ColumnName] or [Value] empty!");
                }

                // The column name is bracketed with any ] doubled, so it is read as a single
                // identifier.
                string TSql = string.Format("Select * From {0} WHERE [{1}]=", DatabaseInfo.TN_Bookings, ColumnName.Replace("]", "]]"));
                // Values that Common.IsNumeric accepts are written unquoted; everything else is
                // quoted with apostrophes doubled.
                if (Common.IsNumeric(Value))
                {
                    TSql += Value.ToString();
                }
                else
                {
                    TSql += "'" + Value.ToString().Replace("'", "''") + "'";
                }

                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, TSql);
                List<Model.Booking> Values = this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, false);
                // Only the first mapped booking, in the order the database returned the rows, is
                // returned. With IncludeDeletedRegular false, a match hidden as a deleted regular
                // booking gives null.
                return (Values.Count == 0 ? null : Values[0]);
            }
            catch (Exception ex) { throw new Exception("Function [Find(ColumnName, Value)].", ex); }
        }

        // Sucht per SQL in den Buchungen Datensätze mit entsprechendem Wert in der Spalte
        public List<Model.Booking> FindAll(string ColumnName, object Value, bool IncludeDeletedRegular = false)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(ColumnName) || string.IsNullOrWhiteSpace(Value.ToString()))
                {
                    throw new Exception("[ColumnName] or [Value] empty!");
                }

                string TSql = string.Format("Select * From {0} WHERE [{1}]=", DatabaseInfo.TN_Bookings, ColumnName.Replace("]", "]]"));
                // Unlike Find, a string is always quoted even when it looks numeric: the string
                // "12" becomes '12' here, but 12 unquoted in Find.
                if (Common.IsNumeric(Value) && (!(Value is string) ))
                {
                    TSql += Value.ToString();
                }
                else
                {
                    TSql += "'" + Value.ToString().Replace("'", "''") + "'";
                }

                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, TSql);
                List<Model.Booking> Values = this.ToBooking(DataSet.Tables[0], IncludeDeletedRegular, false);
                return Values;
            }
            catch (Exception ex) { throw new Exception("Function [Find(ColumnName, Value)].", ex); }
        }

        /// <summary>
        /// Returns, per year, the months that have at least one booking, e.g. 2024 mapped to months
        /// 1 and 3.
        /// </summary>
        public Dictionary<int, List<int>> GetAllMonthsWithBooking()
        {
            string TSql = string.Format("Select strftime('%m', Date), strftime('%Y', Date) From {0} Group By strftime('%m', Date), strftime('%Y', Date) Order By strftime('%Y', Date) Desc", DatabaseInfo.TN_Bookings);
            Dictionary<int, List<int>> Values = new Dictionary<int, List<int>>();
            try
            {
                DataTable DataTable = TableManager.ReadTable(DatabaseInfo.Connection, TSql).Tables[0];
                if (DataTable.Rows.Count > 0)
                {
                    foreach (DataRow Row in DataTable.Rows)
                    {
                        // Column 1 holds the year and column 0 the month; strftime yields month
                        // text such as "03", which Convert.ToByte turns into 3.
                        int Year = Convert.ToInt32(Row[1]);
                        byte Month = Convert.ToByte(Row[0]);
                        if (!Values.ContainsKey(Year))
                        {
                            Values.Add(Year, new List<int>());
                        }
                        // Keeps each month only once per year.
                        if (!Values[Year].Contains(Month))
                        {
                            Values[Year].Add(Month);
                        }
                    }
                }
                return Values;
            }
            catch { throw; }
        }

        /// <summary>
        /// Distinct years that have bookings, as four-digit strings like "2024", newest first.
        /// </summary>
        public List<string> GetAllYears()
        {
            string TSql = string.Format("Select strftime('%Y', Date) From {0} Group By strftime('%Y', Date) Order By strftime('%Y', Date) Desc", DatabaseInfo.TN_Bookings);
            List<string> Years = new List<string>();
            try
            {
                DataTable DataTable = TableManager.ReadTable(DatabaseInfo.Connection, TSql).Tables[0];
                if (DataTable.Rows.Count > 0)
                {
                    foreach (DataRow Row in DataTable.Rows)
                    {
                        string Year = Row[0].ToString();
                        if (!Years.Contains(Year))
                        {
                            Years.Add(Year);
                        }
                    }
                }
                return Years;
            }
            catch { throw; }
        }

        /// <summary>
        /// Lists the CategoryID of every booking with repeats, so a category used by five bookings
        /// appears five times. Values that Common.IsNumeric rejects are skipped.
        /// </summary>
        public List<int> GetUsedCategoryIDs()
        {
            string TSql = string.Format("Select CategoryID From {0}", DatabaseInfo.TN_Bookings);
            List<int> Values = new List<int>();
            try
            {
                DataTable DataTable = TableManager.ReadTable(DatabaseInfo.Connection, TSql).Tables[0];
                if (DataTable.Rows.Count > 0)
                {
                    foreach (DataRow Row in DataTable.Rows)
                    {
                        if (Common.IsNumeric(Row[0]))
                        {
                            Values.Add(Convert.ToInt32(Row[0]));
                        }
                    }
                }
                return Values;
            }
            catch { throw; }
        }

        /// <summary>
        /// Sets one column to NewValue on every row matching Where. Returns false without touching
        /// anything when NewValue is null or ColumnName or Where is empty, and also when
        /// TableManager reports a failed update.
        /// </summary>
        public bool UpdateColumn(string ColumnName, object NewValue, string Where)
        {
            try
            {
                if (NewValue == null || string.IsNullOrEmpty(ColumnName) || string.IsNullOrEmpty(Where))
                {
                    return false;
                }
                UpdateValue Value = new UpdateValue();
                Value.Content.Add(new UpdateValue.Value() { Column = ColumnName, NewValue = NewValue });
                Value.Where = Where;

                // wegen der BankAccountBalances muss bevor das update durchgeführt wird hier noch ein Buchungs-Objekt erstellt werden.
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where {1}", DatabaseInfo.TN_Bookings, Where));
                // Loaded with IncludeDeletedRegular true, so every affected row, hidden or not,
                // gets a journal event. These objects hold the values from before the update.
                List<Model.Booking> BookingsForJournalInfo = ToBooking(DataSet.Tables[0], true);

                if (!TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, new List<UpdateValue> { Value }))
                {
                    return false;
                }
                // Journal events fire only after a successful update, synchronously, with an empty
                // action text.
                BookingsForJournalInfo.ForEach(lBooking =>
                {
                    this.RaiseJournalInfoEventBooking(lBooking, "");
                });

                return true;
            }
            catch { throw; }
        }

        /// <summary>
        /// Updates several columns at once on all rows matching Where, reading the affected
        /// bookings beforehand in the same way as UpdateColumn.
        /// </summary>
        public bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where)
        {
            try
            {
                // Dictionary ists Kollektion von keys mit dem Wert Value als Objekt
                // jeder Key entpricht einer DB Tabellen Spalte
                // bspw. {Spalte, neuer Wert}, {Purpose, "Neuer Wert"}
                //      wobei Purpose der Key ist mit dem objekt als neuer Wert

                // Where Bsp. "ID=1"

                if (KeyValueCollection == null || KeyValueCollection.Keys.Count() <= 0 || string.IsNullOrEmpty(Where))
                {
                    return false;
                }

                UpdateValue Value = new UpdateValue();
                foreach (string Key in KeyValueCollection.Keys)
                {
                    Value.Content.Add(new UpdateValue.Value() { Column = Key, NewValue = KeyValueCollection[Key] });
                }
                Value.Where = Where;

                // wegen der BankAccountBalances muss bevor das update durchgeführt wird hier noch ein Buchungs-Objekt erstellt werden.
                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where {1}", DatabaseInfo.TN_Bookings, Where));
                List<Model.Booking> Bookings = this.ToBooking(DataSet.Tables[0], true);

                if (!TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, new List<UpdateValue> { Value }))
                {
                    return false;
                }

                // der Task ist wegen deadlocks in der DB notwendig
                Task t = Task.Factory.StartNew(() =>
                {
                    // The events run on a background task with the action "Update". The method
                    // returns true without waiting, so journal updates may finish after the caller
                    // continues, and an exception inside the task does not reach the caller.
                    Bookings.ForEach(lBooking =>
                    {
                        this.RaiseJournalInfoEventBooking(lBooking, "Update");
                    });
                    Console.WriteLine(String.Format("Task for updating [UpdateBookingJournal] completed!"));
                });

                return true;
            }
            catch { throw; }
        }

        /// <summary>
        /// Writes every mapped column of the booking to the rows matching Where. Where is not
        /// derived from Booking.ID, so the caller decides which rows change. A null booking counts
        /// as success.
        /// </summary>
        public bool Update(Model.Booking Booking, string Where)
        {
            try
            {
                if (Booking == null)
                {
                    return true;
                }

                Hashtable HashTable = null;
                // Without a hashtable no Guid map is built. If the booking's UniqueID is empty,
                // mapping assigns a new number here, and that number is written by the update.
                DataTable MonthDataTable = this.ToMonthDataTable(new List<Model.Booking> { Booking }, ref HashTable);
                List<UpdateValue> UpdateValues = new List<UpdateValue>();
                foreach (DataRow DataRow in MonthDataTable.Rows)
                {
                    UpdateValue UpdateValue = new UpdateValue();
                    foreach (DataColumn Column in MonthDataTable.Columns)
                    {
                        UpdateValue.Content.Add(new UpdateValue.Value() { Column = Column.ColumnName, NewValue = DataRow[Column] });
                        UpdateValue.Where = Where;
                    }
                    UpdateValues.Add(UpdateValue);
                }

                if (UpdateValues.Count <= 0)
                {
                    return true;
                }
                // Split entries, tags and the journal are only touched after the main row update
                // has succeeded.
                bool Successful = TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, UpdateValues);

                if (!Successful)
                {
                    return Successful;
                }

                if (Booking.IsSplitBooking)
                {
                    // Split entries are replaced, not merged: all entries of the booking are
                    // deleted and the current list is inserted. A failed delete returns before the
                    // insert.
                    using (Main o = ((Main)IUnityContainer.Resolve(typeof(Main))))
                    {
                        Successful = Convert.ToBoolean(o.SplitBookingEntry.Delete(string.Format("BookingID='{0}'", Booking.ID)));
                        if (!Successful)
                        {
                            return Successful;
                        }
                        Successful = o.SplitBookingEntry.Insert(ref Booking);
                    }
                }
                // Tag relations are saved from the booking's current Tags, keyed by Booking.ID.
                this.SaveTagRelations(Booking.ID, Model.TagRelation.EAssociatedItemType.Booking, Booking.Tags);
                this.RaiseJournalInfoEventBooking(Booking, "");

                return Successful;
            }
            catch { throw; }
        }

        /// <summary>
        /// Detaches a document by setting DocumentID to 0 on every booking that points at it; no
        /// journal event is raised.
        /// </summary>
        public bool RemoveDocumentRelations(int DocumentID)
        {
            try
            {
                UpdateValue UpdateValue = new UpdateValue();
                List<UpdateValue> UpdateValues = new List<UpdateValue>();
                UpdateValue.Content.Add(new UpdateValue.Value() { Column = "DocumentID", NewValue = 0 });
                UpdateValue.Where = string.Format("DocumentID={0}", DocumentID);
                UpdateValues.Add(UpdateValue);

                return TableManager.UpdateLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, UpdateValues);
            }
            catch { throw; }
        }

        /// <summary>
        /// Inserts a batch of bookings. Each booking first gets a fresh UniqueID, replacing any
        /// value it had, and all rows go to the database in one InsertLine call. Each row is then
        /// matched back to its booking to copy the stored ID. Only after that are split entries and
        /// tag relations saved, since both need the ID. Null or empty input counts as success.
        /// </summary>
        public bool Insert(Byte Month, ref List<Model.Booking> Bookings)
        {
            try
            {
                if (Bookings == null)
                {
                    return true;
                }
                if (Bookings.Count <= 0)
                {
                    return true;
                }

                // get [UniqueID]
                foreach (IGrouping<int, Finanzmanager.Model.Booking> Group in Bookings.GroupBy(lBooking => lBooking.Date.Year))
                {
                    for (int i = 0; i <= Group.Count() - 1; i++)
                    {
                        // Each call advances the year's counter, so bookings of one year get
                        // consecutive numbers: with the counter at 41, three 2024 bookings become
                        // 0042/2024, 0043/2024 and 0044/2024. Group.ToList() builds a new list
                        // each time, but it holds the same booking objects, so the assignment
                        // reaches the caller's bookings.
                        Group.ToList()[i].UniqueID = GetNextBookingUniqueId(Group.ToList()[i], 0);
                    }
                }

                // Die Hashtable heir füllen, da die Sortierung in den Methoden "ToMonthDataTable()" und "FillDataRow" die untensteende Sortierung unterliegt!
                Hashtable HashTable = new Hashtable();
                // The hashtable maps each booking's Guid to its DataRow. Two bookings with the
                // same Guid make FillDataRow throw, because Hashtable.Add rejects duplicate keys.
                DataTable MonthDataTable = this.ToMonthDataTable(Bookings, ref HashTable);

                if (MonthDataTable.Rows.Count <= 0)
                {
                    return true;
                }
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, MonthDataTable))
                {
                    return false;
                }
                // Finds the booking for each row by looking for the Guid that maps to this exact
                // DataRow instance. If none is found, the row's position is used as an index into
                // Bookings, which lines up because rows are created in list order.
                foreach (DataRow Row in MonthDataTable.Rows)
                {
                    // Starts as Guid.Empty until a matching entry is found.
                    Guid Guid = new Guid();
                    Model.Booking Booking = null;
                    foreach (object Object in HashTable)
                    {
                        if (Object != null && Object is DictionaryEntry)
                        {
                            if (object.Equals(((DictionaryEntry)Object).Value, Row))
                            {
                                Guid = Guid.Parse(((DictionaryEntry)Object).Key.ToString());
                                break;
                            }
                        }
                    }
                    Booking = Bookings.Find(lBooking => lBooking.Guid.Equals(Guid));
                    if (Booking == null)
                    {
                        int Index = MonthDataTable.Rows.IndexOf(Row);
                        if (Index <= Bookings.Count - 1)
                        {
                            Booking = Bookings[Index];
                        }
                    }
                    if (Booking != null)
                    {
                        // The ID comes from the row's ID column after the insert, with 0 as the
                        // fallback passed to GetRowValueInt.
                        Booking.ID = GetRowValueInt(MonthDataTable, "ID", Row, 0);
                        this.RaiseJournalInfoEventBooking(Booking, "");
                    }
                }

                // Split-Entries/Booking-Tag-Relations anlegen
                using (Main oMain = ((Main)IUnityContainer.Resolve(typeof(Main))))
                {
                    // Runs after all booking rows are inserted, so a split-entry failure throws
                    // while those rows are already stored.
                    for (int i = 0; i <= Bookings.Count() - 1; i++)
                    {
                        Model.Booking oBooking = Bookings[i];
                        if (oBooking.IsSplitBooking && !oMain.SplitBookingEntry.Insert(ref oBooking))
                        {
                            throw new Exception(String.Format("Could not save split entries for booking = {0}", oBooking.ID));
                        }
                        this.SaveTagRelations(oBooking.ID, Model.TagRelation.EAssociatedItemType.Booking, oBooking.Tags);
                    }
                }
                return true;
            }
            catch { throw; }
        }

        /// <summary>
        /// Inserts one booking and takes the new ID from the identity value returned by InsertLine.
        /// IsChanged is cleared right after, then split entries and tag relations are saved with
        /// that ID. RaiseJournalInfoEvent lets a caller suppress the journal event.
        /// </summary>
        public bool Insert(Byte Month, Model.Booking Booking, bool RaiseJournalInfoEvent = true)
        {
            try
            {
                if (Booking == null)
                {
                    return true;
                }

                List<Model.Booking> Bookings = new List<Model.Booking> { Booking };
                Hashtable HashTable = null;
                // No Guid map is needed because the single row is identified by the returned
                // identity value. An empty UniqueID is generated during mapping but stays only in
                // the inserted row, not on Booking.
                DataTable MonthDataTable = this.ToMonthDataTable(Bookings, ref HashTable);

                if (MonthDataTable.Rows.Count <= 0)
                {
                    return true;
                }
                int IdenetityValue = 0;
                if (!TableManager.InsertLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, MonthDataTable, ref IdenetityValue))
                {
                    return false;
                }
                Booking.ID = IdenetityValue;
                Booking.IsChanged = false;

                // Split-Entries/Booking-Tag-Relations anlegen
                using (Main oBookingSplitEntries = ((Main)IUnityContainer.Resolve(typeof(Main))))
                {
                    if (Booking.IsSplitBooking && !oBookingSplitEntries.SplitBookingEntry.Insert(ref Booking))
                    {
                        throw new Exception(String.Format("Could not save split entries for booking = {0}", Booking.ID));
                    }

                    this.SaveTagRelations(Booking.ID, Model.TagRelation.EAssociatedItemType.Booking, Booking.Tags);
                }

                if (RaiseJournalInfoEvent) this.RaiseJournalInfoEventBooking(Booking, "");
                return true;
            }
            catch { throw; }
        }

        /// <summary>
        /// Deletes all bookings matching Where after removing their dependent rows. An empty or
        /// whitespace Where returns true and deletes nothing.
        /// </summary>
        public bool Delete(string Where)
        {
            try
            {
                // [Where]
                // Beispiel: ID=10
                // Beispiel: ([ColumnName]=Value /[ColumnName]=Value ... ) AND ([ColumnName]=Value /[ColumnName]=Value ..)
                if (string.IsNullOrWhiteSpace(Where))
                {
                    return true;
                }
                // A leading "Where" in exactly this casing is cut off so the clause can follow the
                // WHERE used below; "Where ID=10" leaves " ID=10".
                if (Where.StartsWith("Where"))
                {
                    Where = Where.Substring(5);
                }

                DataSet DataSet = TableManager.ReadTable(DatabaseInfo.Connection, string.Format("Select * From {0} Where {1}", DatabaseInfo.TN_Bookings, Where));
                // Bookings are read first, including those hidden as deleted regular bookings, so
                // every dependent row can be found by booking ID.
                List<Model.Booking> Bookings = this.ToBooking(DataSet.Tables[0], true);

                using (Main oBookingSplitEntries = ((Main)IUnityContainer.Resolve(typeof(Main))))
                {
                    // For each booking, split entries (only for split bookings), the
                    // regular-booking relation (only when RegularBookingID is above 0) and tag
                    // relations are removed, and a journal event is raised. Any failed delete
                    // throws before the booking rows themselves are deleted.
                    foreach (Model.Booking Booking in Bookings)
                    {
                        if (Booking.IsSplitBooking)
                        {
                            if (!oBookingSplitEntries.SplitBookingEntry.Delete(string.Format("BookingID='{0}'", Booking.ID)))
                            {
                                throw new Exception("Could not delete split entries for booking = " + Booking.ID.ToString());
                            }
                        }
                        if (Booking.RegularBookingID > 0)
                        {
                            if (!oBookingSplitEntries.RegularBookingBooking.Delete(string.Format("BookingID='{0}'", Booking.ID)))
                            {
                                throw new Exception("Could not delete values in relation table regular booking / booking for booking = " + Booking.ID.ToString());
                            }
                        }
                        if (!((Main)IUnityContainer.Resolve(typeof(Main))).TagRelation.Delete(Booking))
                        {
                            throw new Exception("Could not delete all tags for booking = " + Booking.ID.ToString());
                        }
                        RaiseJournalInfoEventBooking(Booking, "");
                    }
                }
                // The booking rows go last, after all dependent rows, and the result of DeleteLine
                // is returned.
                return TableManager.DeleteLine(DatabaseInfo.Connection, new Table { Name = DatabaseInfo.TN_Bookings }, Where);
            }
            catch { throw; }
        }

        #endregion Public methods
    }
}
