/*
 * Runs the database upgrade steps: each step class derives from VersionBase and carries out its
 * work in a fixed order inside Execute. VersionBase keeps the connection string and the Updater;
 * its logger is read from that Updater, and its row readers turn absent or unusable cells into a
 * caller-chosen default. Version_6_5_0 copies token links out of TokenBookings into TokenRelations
 * and then drops TokenBookings. It next copies Documents.Content into DocumentFiles and drops that
 * column, and finally adds a UniqueID column to Bookings and fills it one row at a time.
 * Version_6_7_0 adds a single column to Documents. The workers pass their exceptions up, and
 * Execute logs each one at FATAL, wraps it with a function tag, and always logs the end of the
 * block in its finally clause.
 */
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Publictypes;
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.Logging;
using System;
using System.Collections.Generic;
using System.Data;

namespace Finanzmanager.DSU.Version
{
    /// <summary>
    /// Base class for a single structure step. It shares the connection string, the updater's
    /// logger, and tolerant readers for row values.
    /// </summary>
    public abstract class VersionBase
    {
        #region Construction and Destruction

        /// <summary>
        /// Both values are stored without checks. A null UpdateController only fails later, the
        /// first time Logger or a notification is used.
        /// </summary>
        public VersionBase(string Connection, Updater UpdateController)
        {
            this.Connection = Connection;
            this.UpdateController = UpdateController;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Every database call in the subclasses takes this string. The private setter lets
        /// subclasses read it but not replace it.
        /// </summary>
        protected string Connection { get; private set; }

        protected Updater UpdateController { get; private set; }

        /// <summary>
        /// The logger is read from UpdateController.LogWriter on every access rather than cached,
        /// so each log call uses whatever writer the updater holds at that moment.
        /// </summary>
        protected Logger Logger
        {
            get
            {
                return UpdateController.LogWriter;
            }
        }

        #endregion

        #region Abstract routines

        /// <summary>
        /// Returns true when every step finished and false when a step reports failure without
        /// throwing. In the shown implementations, exceptions come back wrapped rather than as
        /// false.
        /// </summary>
        protected internal abstract bool Execute();

        

        #endregion

        #region Helper routines

        /// <summary>
        /// The GetRowValue helpers return DefaultValue for a missing column, a DBNull value, or a
        /// value that cannot be converted. A missing column therefore never throws here.
        /// </summary>
        protected int GetRowValueInt(DataTable Table, string ColumnName, DataRow Row, int DefaultValue)
        {
            // A numeric value goes through Convert.ToInt32, so "42" gives 42 and "abc" gives
            // DefaultValue. A value that passes the numeric check but lies outside the int range
            // makes Convert.ToInt32 throw instead of returning the default.
            object Val = GetRowValue(Table, ColumnName, Row);

            if (Val == null) return DefaultValue;
            if (!Common.IsNumeric(Val)) return DefaultValue;
            return Convert.ToInt32(Val);
        }

        protected string GetRowValueStr(DataTable Table, string ColumnName, DataRow Row, string DefaultValue)
        {
            object Val = GetRowValue(Table, ColumnName, Row);

            if (Val == null) return DefaultValue;
            // The check is IsNullOrEmpty, not IsNullOrWhiteSpace, so a cell of spaces comes back
            // unchanged. Only a truly empty text falls back to DefaultValue.
            if (string.IsNullOrEmpty(Val.ToString())) return DefaultValue;
            // A cell that is not a string comes back as its ToString text, so the integer 5 comes
            // back as "5".
            return Val.ToString();
        }

        protected decimal GetRowValueDec(DataTable Table, string ColumnName, DataRow Row, decimal DefaultValue)
        {
            // Same gate as the int reader, with Convert.ToDecimal doing the conversion. A value
            // outside the decimal range throws rather than returning the default.
            object Val = GetRowValue(Table, ColumnName, Row);

            if (Val == null) return DefaultValue;
            if (!Common.IsNumeric(Val)) return DefaultValue;
            return Convert.ToDecimal(Val);
        }

        protected DateTime GetRowValueDate(DataTable Table, string ColumnName, DataRow Row, DateTime DefaultValue)
        {
            // Only values that Common.IsDate accepts reach Convert.ToDateTime. Any other value
            // gives DefaultValue.
            object Val = GetRowValue(Table, ColumnName, Row);

            if (Val == null) return DefaultValue;
            if (!Common.IsDate(Val)) return DefaultValue;
            return Convert.ToDateTime(Val);
        }

        /// <summary>
        /// Convert.ToBoolean on a non-empty string such as "yes" throws a FormatException. Only
        /// "True"/"False" text or actual boolean values get through.
        /// </summary>
        protected bool GetRowValueBool(DataTable Table, string ColumnName, DataRow Row, bool DefaultValue)
        {
            object Val = GetRowValue(Table, ColumnName, Row);

            if (Val == null) return DefaultValue;
            // An empty text returns DefaultValue before conversion, so only non-empty values can
            // reach Convert.ToBoolean.
            if (string.IsNullOrEmpty(Val.ToString())) return DefaultValue;
            return Convert.ToBoolean(Val);
        }

        /// <summary>
        /// Returns null to mean "no usable value", and the typed readers map that to their default.
        /// Callers pass the row's own table, so the column check agrees with what Row[ColumnName]
        /// can index.
        /// </summary>
        private object GetRowValue(DataTable Table, string ColumnName, DataRow Row)
        {
            // Checking the Columns collection first avoids the ArgumentException that the DataRow
            // indexer throws for an unknown column name.
            if (!Table.Columns.Contains(ColumnName)) return null;
            if (Row[ColumnName] is DBNull) return null;
            return Row[ColumnName];
        }
        #endregion
    }

    /// <summary>
    /// Upgrade step with four workers that all use the inherited Connection and Logger. The summary
    /// on Execute gives the order they must run in.
    /// </summary>
    public class Version_6_5_0 : VersionBase
    {
        #region Construction and Destruction

        /// <summary>
        /// Hands both arguments to VersionBase and has no state of its own.
        /// </summary>
        public Version_6_5_0(string Connection, Updater UpdateController)
            :base(Connection, UpdateController)
        {

        }
        #endregion

        #region Implementing abstract routines

        /// <summary>
        /// Order matters in this step. Token links are copied before TokenBookings is dropped, and
        /// document contents are copied before Documents.Content is deleted. Swapping either pair
        /// would lose data.
        /// </summary>
        protected internal override bool Execute()
        {
            try
            {
                Logger.WriteLog("Beginne Update der Datenbank auf Version '6.5.0.0' ...", Logger.ELogLevel.MOST);

                Logger.WriteLog("- Starte Update der Tabelle 'TokenRelations' -", Logger.ELogLevel.MOST);
                // Each worker is checked in turn. The first one that reports false ends Execute,
                // and the steps already run stay applied in the database.
                if (!UpdateTokenRelations(Connection))
                {
                    return false;
                }
                Logger.WriteLog("- Ende Update der Tabelle 'TokenRelations' -", Logger.ELogLevel.MOST);

                Logger.WriteLog("- Entferne Tabelle 'TokenBookings' aus der Datenbank -", Logger.ELogLevel.MOST);
                // Runs only after UpdateTokenRelations has returned true, so the links are already
                // stored in TokenRelations when the source table goes.
                if (!DeleteTable(Connection))
                {
                    return false;
                }
                Logger.WriteLog("- Löschen erfolgreich abgeschlossen -", Logger.ELogLevel.MOST);


                Logger.WriteLog("- Starte Update der Tabelle 'DocumentFiles' -", Logger.ELogLevel.MOST);
                if (!MoveDocumentsContent(Connection))
                {
                    return false;
                }
                Logger.WriteLog("- Ende Update der Tabelle 'DocumentFiles' -", Logger.ELogLevel.MOST);

                Logger.WriteLog("- Starte Update der Tabelle 'Bookings' -", Logger.ELogLevel.MOST);
                // The Bookings step runs last. A failure there leaves the token and document moves
                // in place.
                if (!UpdateBookingsTable(Connection))
                {
                    return false;
                }
                Logger.WriteLog("- Ende Update der Tabelle 'Bookings' -", Logger.ELogLevel.MOST);

                return true;

            }
            catch (Exception ex)
            {
                // The original message is logged before wrapping, so the log keeps the text even
                // if the caller only shows the outer exception.
                Logger.WriteLog(ex.Message, Logger.ELogLevel.FATAL);
                // The inner exception is kept as InnerException. The new message is the old one
                // followed by a line break and "Function: [UpdateDatabase V6.5.0]".
                throw new Exception($"{ex.Message}{Environment.NewLine}Function: [UpdateDatabase V6.5.0]", ex);
            }
            finally
            {
                // The finally block runs on success, on a false return and on an exception, so the
                // end marker and the blank separator line are logged in every case.
                Logger.WriteLog("Ende Updateblock Version '6.5.0.0'", Logger.ELogLevel.NORMAL);
                Logger.WriteLog("", Logger.ELogLevel.MOST);
            }
        }

        #endregion

        #region Workers

        /// <summary>
        /// Either returns true or throws. The shown code has no path that returns false.
        /// </summary>
        private bool DeleteTable(string ConnectionString)
        {
            try
            {
                // Database.Table carries out the operations, while the Contracts Table objects
                // passed to it only describe a table by name and, where needed, its columns.
                Database.Table Table = new Database.Table();

                Logger.WriteLog("+++ Lösche Tabelle 'TokenBookings' ... +++", Logger.ELogLevel.MOST);

                if (Table.TableExists(ConnectionString, new Finanzmanager.Contracts.Publictypes.Database.Table() { Name = "TokenBookings" }))
                {
                    // If TokenBookings is already absent, the success message below is still
                    // logged. That makes this step safe to repeat.
                    if (!Convert.ToBoolean(Table.DeleteTable(ConnectionString, new Finanzmanager.Contracts.Publictypes.Database.Table() { Name = "TokenBookings" })))
                    {
                        // The result of DeleteTable goes through Convert.ToBoolean, so a false
                        // result becomes an exception rather than a false return.
                        throw new Exception("Unable to delete 'TokenBookings'!");
                    }
                }
                else
                {
                    Logger.WriteLog("---- Die Tabelle 'TokenBookings' existiert bereits nicht mehr.", Logger.ELogLevel.MOST);
                }

                Logger.WriteLog("+++ Tabelle 'TokenBookings' wurde erfolgreich gelöscht. +++", Logger.ELogLevel.MOST);
                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Returns true when there is nothing to move or no rows. Otherwise it returns the result
        /// of the insert, so a false from InsertLine stops Execute before TokenBookings is dropped.
        /// </summary>
        private bool UpdateTokenRelations(string ConnectionString)
        {
            try
            {
                Database.Table Table = new Database.Table();
                // 6.6.0 reads 'TokenRelations', which the current schema no longer creates.
                if (!Table.TableExists(ConnectionString, new Table() { Name = "TokenRelations" }))
                {
                    // Creates the table with three Integer columns whose names match the temporary
                    // DataTable built below.
                    Table.CreateTable(ConnectionString, new Table() { Name = "TokenRelations", Columns = new List<TableColumn>() { new TableColumn() { Name = "TokenID", Typ = "Integer" }, new TableColumn() { Name = "AssociatedItemID", Typ = "Integer" }, new TableColumn() { Name = "AssociatedItemType", Typ = "Integer" } } });
                }

                // Without TokenBookings there is nothing to move, which lets a repeated run skip
                // this work.
                if (!Table.TableExists(ConnectionString, new Finanzmanager.Contracts.Publictypes.Database.Table() { Name = "TokenBookings" }))
                {
                    Logger.WriteLog("+++ Die Tabelle 'TokenBookings' existiert nicht, demzufolge ist auch ein Updater nicht erforderlich. +++", Logger.ELogLevel.MOST);
                    return true;
                }
                Logger.WriteLog("+++ Verarbeite die Tabelle 'TokenBookings' ... +++", Logger.ELogLevel.MOST);
                Logger.WriteLog("---- Lese den Inhalt der Tabelle aus ...", Logger.ELogLevel.MOST);
                // The table is read through the Connection property, while the other calls use the
                // ConnectionString parameter. Both hold the same value here.
                DataSet DS = Table.ReadTable(Connection, new Finanzmanager.Contracts.Publictypes.Database.Table() { Name = "TokenBookings" });
                // A read that returns no DataSet, or one without tables, counts as a missing table
                // even though TableExists succeeded just before.
                if (DS == null || DS.Tables == null || DS.Tables.Count <= 0)
                {
                    throw new NullReferenceException("Table 'TokenBookings' not found in database!");
                }

                Logger.WriteLog("---- Es wurden " + Convert.ToString(DS.Tables[0].Rows.Count) + " Zeilen ausgelesen", Logger.ELogLevel.MOST);

                Logger.WriteLog("+++ Die Tabelle 'TokenRelations' wird nun angepasst. +++", Logger.ELogLevel.MOST);

                Logger.WriteLog("---- Übernehme den Inhalt von 'TokenBookings' in 'TokenRelations' ...", Logger.ELogLevel.MOST);
                // The in-memory table uses the same three column names as TokenRelations. Its rows
                // are sent in one InsertLine call.
                DataTable DTBookingTemp = new DataTable();
                DTBookingTemp.Columns.Add("TokenID", typeof(int));
                DTBookingTemp.Columns.Add("AssociatedItemID", typeof(int));
                DTBookingTemp.Columns.Add("AssociatedItemType", typeof(int));

                // Each TokenBookings row produces exactly one link row, including rows whose IDs
                // all read as 0.
                foreach (DataRow row in DS.Tables[0].Rows)
                {
                    // Missing or non-numeric IDs read as 0.
                    int IDReg = GetRowValueInt(DS.Tables[0], "RegularBookingID", row, 0);
                    int IDNormal = GetRowValueInt(DS.Tables[0], "BookingID", row, 0);
                    int IDToken = GetRowValueInt(DS.Tables[0], "TokenID", row, 0);

                    // --- fill the Link table
                    DataRow NewRow = DTBookingTemp.NewRow();
                    // The row is attached before its fields are set. All three columns are
                    // assigned in the lines that follow, so no row is inserted half-filled.
                    DTBookingTemp.Rows.Add(NewRow);
                    NewRow["TokenID"] = IDToken;
                    // A positive RegularBookingID takes precedence. The link then gets type 2;
                    // otherwise it points at BookingID with type 1. For example,
                    // RegularBookingID=7 and BookingID=0 gives (token, 7, 2), and
                    // RegularBookingID=0 and BookingID=12 gives (token, 12, 1).
                    NewRow["AssociatedItemID"] = IDReg > 0 ? IDReg : IDNormal;
                    NewRow["AssociatedItemType"] = IDReg > 0 ? 2 : 1;
                }
                if (DTBookingTemp != null && DTBookingTemp.Rows != null)
                {
                    if (DTBookingTemp.Rows.Count > 0)
                    {
                        Logger.WriteLog("     Es werden nun " + Convert.ToString(DTBookingTemp.Rows.Count) + " Zeilen in die Zwischentabelle übernommen ...", Logger.ELogLevel.MOST);
                        // The insert result is returned directly, so a failure here reports false
                        // instead of throwing like the documents step does.
                        return Table.InsertLine(ConnectionString, new Table() { Name = "TokenRelations" }, DTBookingTemp);
                    }
                    else
                    {
                        // With no rows, nothing is inserted and the method falls through to the
                        // success log and returns true.
                        Logger.WriteLog("     Es gibt keine Tokens. Alles ist also ok!!!", Logger.ELogLevel.MOST);
                    }
                }
                else
                {
                    throw new NullReferenceException("Data table 'TokenRelationsDataTable' not present!");
                }

                Logger.WriteLog("+++ Die Tabelle 'TokenRelations' wurde erfolgreich angepasst. +++", Logger.ELogLevel.MOST);
                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Either returns true or throws. An insert failure throws before the column is dropped, so
        /// Documents.Content stays in place.
        /// </summary>
        private bool MoveDocumentsContent(string ConnectionString)
        {
            try
            {
                Database.Table Table = new Database.Table();

                Logger.WriteLog("+++ Verarbeite die Tabelle 'Documents' ... +++", Logger.ELogLevel.MOST);
                Logger.WriteLog("---- Lese den Inhalt der Tabelle aus ...", Logger.ELogLevel.MOST);
                // The whole Documents table, including every stored content value, is loaded into
                // memory in one read.
                DataSet DS = Table.ReadTable(Connection, new Finanzmanager.Contracts.Publictypes.Database.Table() { Name = "Documents" });
                if (DS == null || DS.Tables == null || DS.Tables.Count <= 0)
                {
                    throw new NullReferenceException("Table 'Documents' not found in database!");
                }
                Logger.WriteLog("---- Es wurden " + Convert.ToString(DS.Tables[0].Rows.Count) + " Zeilen ausgelesen", Logger.ELogLevel.MOST);

                // If the Content column is already gone, the move has been done before, so the
                // step returns at once and can be run again safely.
                if (!DS.Tables[0].Columns.Contains("Content"))
                {
                    Logger.WriteLog("+++ Die Spalte 'Content' existiert in 'Documents' nicht mehr, demzufolge ist keine Übernahme erforderlich. +++", Logger.ELogLevel.MOST);
                    return true;
                }

                Logger.WriteLog("+++ Die Tabelle 'DocumentFiles' wird nun befüllt. +++", Logger.ELogLevel.MOST);

                Logger.WriteLog("---- Der Inhalt der Spalte 'Content' der Tabelle 'Documents' wird nun nach 'DocumentFiles.Content' verschoben ...", Logger.ELogLevel.MOST);
                // The temporary table holds only the document ID and the raw bytes, with the
                // column names used by DocumentFiles.
                DataTable DTDocumentsTemp = new DataTable();
                DTDocumentsTemp.Columns.Add("DocumentID", typeof(int));
                DTDocumentsTemp.Columns.Add("Content", typeof(byte[]));
                foreach (DataRow row in DS.Tables[0].Rows)
                {
                    // --- fill a temp table with the documents content
                    DataRow NewRow = DTDocumentsTemp.NewRow();
                    DTDocumentsTemp.Rows.Add(NewRow);
                    // A missing or non-numeric ID reads as 0, which passes the check below. Only a
                    // negative ID stops the move.
                    int ID = GetRowValueInt(DS.Tables[0], "ID", row, 0);
                    if (ID < 0)
                    {
                        // The message reports the zero-based position of the row in the read
                        // table, not its ID.
                        throw new Exception(string.Format($"Missing Id for row value {DS.Tables[0].Rows.IndexOf(row)}!"));
                    }
                    NewRow["DocumentID"] = ID;
                    // A NULL content is carried over as null. Any other value must be a byte
                    // array, or the cast throws.
                    NewRow["Content"] = row["Content"].GetType().Equals(typeof(System.DBNull)) ? null : (Byte[])row["Content"];
                }
                if (DTDocumentsTemp != null && DTDocumentsTemp.Rows != null)
                {
                    if (DTDocumentsTemp.Rows.Count > 0)
                    {
                        Logger.WriteLog("     Es werden nun " + Convert.ToString(DTDocumentsTemp.Rows.Count) + " Zeilen in die neue Tabelle 'DocumentFiles' übernommen ...", Logger.ELogLevel.MOST);
                        // An insert failure throws, so control never reaches the DeleteColumn call
                        // below.
                        if (!Table.InsertLine(ConnectionString, new Table() { Name = "DocumentFiles" }, DTDocumentsTemp))
                        {
                            throw new Exception("Unable to store data into 'DocumentFiles'!");
                        }
                    }
                    else
                    {
                        // With no documents, nothing is inserted, but the method still goes on to
                        // drop the Content column.
                        Logger.WriteLog("     Es gibt keine Dokumente. Alles ist also ok!!!", Logger.ELogLevel.MOST);
                    }
                }
                else
                {
                    throw new NullReferenceException("Data table 'DocumentFilesDataTable' not present!");
                }

                Logger.WriteLog("+++ Die Tabelle 'DocumentFiles' wurde erfolgreich angepasst. +++", Logger.ELogLevel.MOST);


                Logger.WriteLog("+++ Lösche Spalte 'Content' aus der Tabelle 'Documents' ... +++", Logger.ELogLevel.MOST);

                // The column is dropped only after the insert into DocumentFiles has succeeded,
                // because this is the only copy of the content.
                Table DocumentTable = new Table() { Name = "Documents" };
                // The descriptor names only the column to remove, so DeleteColumn gets Documents
                // with Content as its single column.
                DocumentTable.Columns.Add(new TableColumn() { Name = "Content" });
                if (!Table.DeleteColumn(ConnectionString, DocumentTable))
                {
                    throw new Exception("Unable to delete column 'Content' in 'Documents'!");
                }

                Logger.WriteLog("+++ Die Tabelle 'Documents' wurde erfolgreich angepasst. +++", Logger.ELogLevel.MOST);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// One descriptor, Bookings with a single UniqueID column, is handed first to AddColumn and
        /// then to UpdateBookings.
        /// </summary>
        private bool UpdateBookingsTable(string ConnectionString)
        {
            try
            {
                Table Table = new Table() { Name = "Bookings" };

                Logger.WriteLog("+++ Die Tabelle 'Bookings' wird nun angepasst. +++", Logger.ELogLevel.MOST);

                Logger.WriteLog("---- Füge der Tabelle die neuen Spalten hinzu", Logger.ELogLevel.MOST);
                // The type text "Text(255)" is passed as is to the database layer as the column
                // definition.
                Table.Columns = new List<TableColumn>() {   new TableColumn() { Name = "UniqueID", Typ = "Text(255)" }  };

                // A false result from AddColumn becomes an exception here, which Execute then logs
                // and wraps.
                if (!AddColumn(ConnectionString, Table))
                {
                    throw new Exception("Achtung!! Die neuen Spalten konnten nicht angelegt werden. Update wird abgebrochen!");
                }

                Logger.WriteLog("---- Übernehmen alle bisherigen Nummern in die Tablle", Logger.ELogLevel.MOST);
                if (!UpdateBookings(ConnectionString, Table))
                {
                    throw new Exception("Achtung!! Die Buchungsnummern konnten nicht übernommen werden! Update wird abgebrochen!");
                }

                Logger.WriteLog("+++ Die Tabelle 'Bookings' wurde erfolgreich angepasst. +++", Logger.ELogLevel.MOST);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Throws if the table is missing, returns false if adding the column fails, and returns
        /// true if the column was added or was already present.
        /// </summary>
        private bool AddColumn(string ConnectionString, Table Table)
        {
            try
            {
                ITable Hndl = new Database.Table();

                // The existence check uses a new Database.Table instance rather than Hndl. Both
                // are the same handler type.
                if (!new Database.Table().TableExists(ConnectionString, Table))
                {
                    throw new Exception("Tabelle " + Table.Name + " nicht vorhanden! Function[AddColumn]");
                }

                // The column is added only if it does not exist yet, so running the step again
                // leaves the table as it is.
                if (!Hndl.ColumnExists(ConnectionString, Table))
                {
                    if (!Hndl.AddColumn(ConnectionString, Table))
                    {
                        return false;
                    }
                }
                return true;

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Builds a UniqueID for every Bookings row from its Kind, ID and Date, and writes it back
        /// with one update per row.
        /// </summary>
        private bool UpdateBookings(string ConnectionString, Table Table)
        {
            try
            {
                ITable Hndl = new Database.Table();

                Database.Table TableWorker = new Database.Table();
                // The table must exist before reading. A missing Bookings table throws with the
                // function name in the message.
                if (!TableWorker.TableExists(ConnectionString, Table))
                {
                    throw new Exception("Tabelle " + Table.Name + " nicht vorhanden! Function[UpdateBookings]");
                }

                Logger.WriteLog("---- Lese den Inhalt der Tabelle aus ...", Logger.ELogLevel.MOST);
                DataSet DS = TableWorker.ReadTable(Connection, Table);
                if (DS == null || DS.Tables == null || DS.Tables.Count <= 0)
                {
                    throw new NullReferenceException("Table 'Bookings' not found in database!");
                }

                Logger.WriteLog("---- Es wurden " + Convert.ToString(DS.Tables[0].Rows.Count) + " Zeilen ausgelesen", Logger.ELogLevel.MOST);

                Logger.WriteLog("---- Übernehme die bisherigen Buchungsnummern ...", Logger.ELogLevel.MOST);
                foreach (DataRow Row in DS.Tables[0].Rows)
                {
                    // The first number is the zero-based row index. For 3 rows the messages read
                    // "0 of 3", "1 of 3", "2 of 3".
                    UpdateController.RaiseNotification(string.Format("Processing booking {0} of {1} ...", DS.Tables[0].Rows.IndexOf(Row), DS.Tables[0].Rows.Count));

                    // A missing or non-numeric ID reads as 0. That ID appears in the generated
                    // number and in the update condition "ID=0".
                    int ID = GetRowValueInt(DS.Tables[0], "ID", Row, 0);
                    DateTime Date = GetRowValueDate(DS.Tables[0], "Date", Row, new DateTime());
                    // A missing Kind counts as "Ausgabe" and so gets the prefix "A". Any value
                    // whose first letter is not A/a gets "E".
                    string Kind = GetRowValueStr(DS.Tables[0], "Kind", Row, "Ausgabe");
                    // Format is prefix, ID padded to four digits, then the booking year. For
                    // example, Kind "Ausgabe", ID 42 in 2019 gives "A 0042/2019". IDs above 9999
                    // keep all their digits. A missing date yields year 1.
                    string UniqueID = string.Format("{0} {1}/{2}",
                        Kind[0].ToString().Equals("A", StringComparison.CurrentCultureIgnoreCase) ? "A" : "E",
                        string.Format("{0:0000}", ID),
                        Date.Year.ToString());

                    // Each update carries one column/value pair and a Where clause built from the
                    // ID, so ID 42 gives "ID=42".
                    List<UpdateValue> Update = new List<UpdateValue>();
                    Update.Add(new UpdateValue()
                    {
                        Content = new List<UpdateValue.Value>() { new UpdateValue.Value() { Column = "UniqueID", NewValue = UniqueID } },
                        Where = string.Format("ID={0}", ID)
                    });
                    // Each booking is written with its own update, keyed by ID. A failure throws
                    // partway through, and rows already updated stay changed.
                    if (!Hndl.UpdateLine(ConnectionString, Table, Update))
                    {
                        throw new Exception(string.Format($"Unable to update booking = {ID} in table!"));
                    }
                }

                // This final notification is also sent when the table has no rows and the loop
                // never runs.
                UpdateController.RaiseNotification("finishing ...");

                return true;
            }
            catch (Exception ex)
            {

                throw ex;
            }
        }

        #endregion
    }
    
    /// <summary>
    /// Adds the VirtualFolderID column to Documents. Only the column is created; no values are
    /// filled in.
    /// </summary>
    public class Version_6_7_0 : VersionBase
    {
        #region Construction and Destruction

        /// <summary>
        /// Hands both arguments to VersionBase and adds no state of its own.
        /// </summary>
        public Version_6_7_0(string Connection, Updater UpdateController)
            :base(Connection, UpdateController)
        {

        }
        #endregion

        #region Implementing routines

        /// <summary>
        /// Runs a single worker. It logs, wraps errors and writes the end-of-block log with the
        /// same try/catch/finally pattern as the 6.5.0 step.
        /// </summary>
        protected internal override bool Execute()
        {
            try
            {
                Logger.WriteLog("Beginne Update der Datenbank auf Version '6.7.0.0' ...", Logger.ELogLevel.MOST);

                Logger.WriteLog("- Aktualisiere Tabelle 'Documents' -", Logger.ELogLevel.MOST);
                // A false result from the worker returns false without logging the completion
                // line. The finally block still writes the end marker.
                if (!UpdateDocumentsTable(Connection))
                {
                    return false;
                }
                Logger.WriteLog("- Aktualisieren der Tabelle abgeschlossen. -", Logger.ELogLevel.MOST);

                return true;

            }
            catch (Exception ex)
            {
                // The message is logged at FATAL before the exception is wrapped with a function
                // tag, and the original stays as the inner exception.
                Logger.WriteLog(ex.Message, Logger.ELogLevel.FATAL);
                // The exception text and the end-of-block log name 6.6.0 even though this step
                // targets 6.7.0.0.
                throw new Exception($"{ex.Message}{Environment.NewLine}Function: [UpdateDatabase V6.6.0]", ex);
            }
            finally
            {
                Logger.WriteLog("Ende Updateblock Version '6.6.0.0'", Logger.ELogLevel.NORMAL);
                Logger.WriteLog("", Logger.ELogLevel.MOST);
            }
        }

        #endregion

        #region Worker

        /// <summary>
        /// Either returns true or throws. A false result from AddColumn becomes an exception here.
        /// </summary>
        private bool UpdateDocumentsTable(string ConnectionString)
        {
            try
            {
                Table Table = new Table() { Name = "Documents" };

                Logger.WriteLog("+++ Die Tabelle 'Documents' wird nun angepasst. +++", Logger.ELogLevel.MOST);

                Logger.WriteLog("---- Füge der Tabelle die neuen Spalten hinzu", Logger.ELogLevel.MOST);
                // The new column is declared with the type text "VarChar(5)". An existing
                // VirtualFolderID column is left unchanged by AddColumn.
                Table.Columns = new List<TableColumn>() {   new TableColumn() { Name = "VirtualFolderID", Typ = "VarChar(5)" }  };

                if (!AddColumn(ConnectionString, Table))
                {
                    throw new Exception("Achtung!! Die neuen Spalten konnten nicht angelegt werden. Update wird abgebrochen!");
                }

                Logger.WriteLog("+++ Die Tabelle 'Documents' wurde erfolgreich angepasst. +++", Logger.ELogLevel.MOST);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same rules as the booking step: the table must exist, and the column is added only when
        /// absent.
        /// </summary>
        private bool AddColumn(string ConnectionString, Table Table)
        {
            try
            {
                ITable Hndl = new Database.Table();

                // A missing Documents table throws here instead of returning false, so Execute
                // wraps it and the caller sees an exception.
                if (!new Database.Table().TableExists(ConnectionString, Table))
                {
                    throw new Exception("Tabelle " + Table.Name + " nicht vorhanden! Function[AddColumn]");
                }

                if (!Hndl.ColumnExists(ConnectionString, Table))
                {
                    // Only the result of the add is returned, so a column that already exists
                    // counts as success.
                    if (!Hndl.AddColumn(ConnectionString, Table))
                    {
                        return false;
                    }
                }
                return true;

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion
    }
}
