/*
 * Moves the Bookings table to the 6.5.1 layout by removing the time of day from every booking
 * date. Execute logs the start and end of the step and runs UpdateBookings. UpdateBookings reads
 * the whole table once, then writes a corrected date back row by row through UpdateLine, keyed by
 * ID. A missing Bookings table counts as success. Any exception is logged and passed on to the
 * caller with the version tag added.
 */
using System;
using System.Collections.Generic;
using System.Data;

using Finanzmanager.Utilities.Logging;
using Finanzmanager.Database;
using Finanzmanager.Contracts.Publictypes.Database;

namespace Finanzmanager.DSU.Version
{
    public class Version_6_5_1 : VersionBase
    {
        public Version_6_5_1(string Connection, Updater UpdateController) : base(Connection, UpdateController) { }

        /// <summary>
        /// Returns false only when UpdateBookings returns false, and the code shown there returns
        /// true or throws. An exception is logged at error level and thrown again wrapped, with its
        /// message, a newline and the function tag, and the original kept as InnerException.
        /// </summary>
        protected internal override bool Execute()
        {
            try
            {
                Logger.WriteLog(string.Format("Beginne Update der Datenbank auf Version '{0}' ...", "6.5.1.0"), Logger.ELogLevel.info);

                // Update anwenden

                Logger.WriteLog("- Starte Bereinigung der Tabelle 'Bookings' -", Logger.ELogLevel.info);
                if ( !UpdateBookings(Connection) )
                    return false;

                Logger.WriteLog("- Ende der Bereinigung der Tabelle 'Bookings' -", Logger.ELogLevel.info);
            }
            catch (System.Exception exc)
            {
                Logger.WriteLog(exc.Message, Logger.ELogLevel.error);
                throw new Exception(string.Format("{0}{1}{2}", exc.Message, Environment.NewLine, "Function: [UpdateDatabase V6.5.1]"), exc);
            }
            finally
            {
                // The finally block runs on success, on a false return and on an exception, so the
                // end marker and the blank separator line are always logged.
                Logger.WriteLog(string.Format("Ende Updateblock Version '{0}'", "6.5.1.0"), Logger.ELogLevel.debug);
                Logger.WriteLog("", Logger.ELogLevel.info);
            }

            return true;
        }

        /// <summary>
        /// Methode zur Bereinigung der Tabelle 'Bookings'
        /// </summary>
        private bool UpdateBookings(string ConnectionString)
        {
            try
            {
                // Ersten von allem muss die Datenbank überprüft werden
                var DataTable = new Finanzmanager.Database.Table();

                // Prüfung ob Tabelle 'Bookings' vorhanden ist
                if (!DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Bookings" }))
                {
                    // When the table is absent there is nothing to fix, so the step reports
                    // success and Execute goes on.
                    Logger.WriteLog("+++ Die Tabelle 'Bookings' existiert nicht, demzufolge ist auch ein Updater nicht erforderlich. +++", Logger.ELogLevel.info);
                    return true;
                }

                Logger.WriteLog("+++ Verarbeite die Tabelle 'Bookings' ... +++", Logger.ELogLevel.info);
                Logger.WriteLog("---- Lese den Inhalt der Tabelle aus ...", Logger.ELogLevel.info);

                // Übernahme der Bestandsdaten in eine Temporäre Tabelle
                DataSet dstBookings = DataTable.ReadTable(Connection, new Contracts.Publictypes.Database.Table() { Name = "Bookings" });

                // A table that exists but yields no result set is treated as an error instead of
                // being skipped.
                if (dstBookings == null || dstBookings.Tables == null || dstBookings.Tables.Count <= 0)
                    throw new NullReferenceException("Table 'Bookings' not found in database!");

                // Wir werden die Tabelle "Bookings" Schritt für Schritt ummodeln
                Logger.WriteLog(string.Format("---- Es wurden {0} Zeilen ausgelesen", Convert.ToString(dstBookings.Tables[0].Rows.Count)), Logger.ELogLevel.info);

                Logger.WriteLog(string.Format("+++ Es wird nun in der Tabelle 'Bookings' nach nicht korrekt gespeicherten Datumswerten gesucht +++"), Logger.ELogLevel.info);

                // Each row with a time part is fixed by its own UpdateLine call. A failure throws
                // and stops the loop, and rows fixed before it are not undone here.
                foreach (DataRow drUpdateRow in dstBookings.Tables[0].Rows)
                {
                    // Wert auslesen
                    var ID = GetRowValueInt(dstBookings.Tables[0], "ID", drUpdateRow, 0);
                    // The fallback new DateTime() has a time of day of zero, so a row that falls
                    // back to it is left untouched by the check below.
                    var Date = GetRowValueDate(dstBookings.Tables[0], "Date", drUpdateRow, new DateTime());

                    // Wenn die Uhrzeit nicht 0:00 Uhr ist, ist es ein Kandidat fürs Updates
                    if (Date.TimeOfDay != new TimeSpan(0, 0, 0))
                    {
                        Logger.WriteLog(string.Format("----- Korrigiere Datum {0} von Buchung {1}", Date.ToString(), ID), Logger.ELogLevel.info);

                        // Date.Date keeps the day and sets the time to 00:00, so a value at 13:45
                        // is written back as the same day at midnight.
                        UpdateValue UV = new UpdateValue();
                        UV.Content.Add(new UpdateValue.Value() { Column = "Date", NewValue = Date.Date });
                        // The filter is built from the integer ID, for example ID 42 gives "ID =
                        // 42". A row whose ID falls back to 0 targets "ID = 0".
                        UV.Where = string.Format("ID = {0}", ID);

                        if (!DataTable.UpdateLine(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Bookings" }, new List<UpdateValue>() { UV }))
                            throw new Exception(string.Format("An occurred while updating booking with id {0}!", ID));
                    }
                }

                Logger.WriteLog("+++ Die Tabelle 'Bookings' wurde erfolgreich angepasst. +++", Logger.ELogLevel.info);
                return true;
            }
            catch (Exception exc)
            {
                // A bare throw keeps the original stack trace, and Execute adds the version
                // context.
                throw;
            }
        }
    }
}
