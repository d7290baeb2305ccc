/*
 * Migrates tagging data for version 6.6.0 by copying the Tokens and TokenRelations tables into
 * Tags and TagRelations, then dropping the old tables. MoveTags inserts one Tags row per token and
 * records in a Hashtable which new tag ID replaced which old token ID. It then re-creates each
 * relation with the new ID. RemoveTables runs only after MoveTags succeeds, because it deletes the
 * source data the copy needs. Every failure is raised as an exception, which Execute logs and
 * wraps with the version tag.
 */
using System;
using System.Collections;
using System.Data;

using Finanzmanager.Utilities.Logging;
using Finanzmanager.Database;
using Finanzmanager.Contracts.Publictypes.Database;

namespace Finanzmanager.DSU.Version
{
    public class Version_6_6_0 : VersionBase
    {
        public Version_6_6_0(string Connection, Updater UpdateController) : base(Connection, UpdateController) { }

        /// <summary>
        /// The tables are dropped only after the copy has returned true. An exception in MoveTags
        /// skips RemoveTables, so the old tables remain.
        /// </summary>
        protected internal override bool Execute()
        {
            try
            {
                Logger.WriteLog(string.Format("Beginne Update der Datenbank auf Version '{0}' ...", "6.6.0.0"), Logger.ELogLevel.info);

                // Update anwenden

                Logger.WriteLog("- Starte Übernahme der Daten von 'Tokens' zu 'Tags' -", Logger.ELogLevel.info);
                // If Tokens is missing, MoveTags returns true without copying anything, and
                // RemoveTables still drops TokenRelations if that table exists.
                if ( !MoveTags(Connection) )
                    return false;
                Logger.WriteLog("- Ende der Übernahme der Bestandsdaten -", Logger.ELogLevel.info);
                Logger.WriteLog("- Lösche nicht mehr benötigte Tabellen -", Logger.ELogLevel.info);
                if (!RemoveTables(Connection))
                    return false;
                Logger.WriteLog("- Nicht mehr benötigte Tabellen erfolgreich entfernt. -", Logger.ELogLevel.info);
            }
            catch (System.Exception exc)
            {
                Logger.WriteLog(exc.Message, Logger.ELogLevel.error);
                throw new Exception(string.Format("{0}{1}{2}", exc.Message, Environment.NewLine, "Function: [UpdateDatabase V6.6.0]"), exc);
            }
            finally
            {
                // Runs on every exit path, so the end marker and the separator line are always
                // written.
                Logger.WriteLog(string.Format("Ende Updateblock Version '{0}'", "6.6.0.0"), Logger.ELogLevel.debug);
                Logger.WriteLog("", Logger.ELogLevel.info);
            }

            return true;
        }

        /// <summary>
        /// Methode zur Übernahme der Daten von 'Tokens' und 'TokenRelations' zu 'Tags' und 'TagRelations'
        /// </summary>
        private bool MoveTags(string ConnectionString)
        {
            try
            {
                // Ersten von allem muss die Datenbank überprüft werden
                var DataTable = new Finanzmanager.Database.Table();

                // Prüfung ob Tabelle 'Tokens' vorhanden ist
                if (!DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table(){ Name = "Tokens" }))
                {
                    Logger.WriteLog("+++ Die Tabelle 'Tokens' existiert nicht, demzufolge ist auch ein Update nicht erforderlich. +++", Logger.ELogLevel.info);
                    return true;
                }

                Logger.WriteLog("+++ Verarbeite die Tabelle 'Tokens' ... +++", Logger.ELogLevel.info);
                Logger.WriteLog("---- Lese den Inhalt der Tabelle aus ...", Logger.ELogLevel.info);

                // Übernahme der Bestandsdaten in eine Temporäre Tabelle
                DataSet dstTokens = DataTable.ReadTable(Connection, new Contracts.Publictypes.Database.Table() { Name = "Tokens" });

                if (dstTokens == null || dstTokens.Tables == null || dstTokens.Tables.Count <= 0)
                    throw new NullReferenceException("Table 'Tokens' not found in database!");

                // Wir werden die Tabelle Schritt für Schritt ummodeln
                Logger.WriteLog(string.Format("---- Es wurden {0} Zeilen ausgelesen", dstTokens.Tables[0].Rows.Count), Logger.ELogLevel.info);

                // Maps each old token ID (key) to the tag ID the database assigned (value).
                // Hashtable.Add throws on a duplicate key, so two token rows with the same ID
                // abort the migration. This includes two rows whose ID falls back to 0.
                Hashtable TagTranslationTable = new Hashtable();
                Logger.WriteLog(string.Format("----- Übernehme Tags in neue Tabelle ..."), Logger.ELogLevel.info);

                foreach (DataRow drUpdateRow in dstTokens.Tables[0].Rows)
                {
                    // Wert auslesen
                    var TokenName = GetRowValueStr(dstTokens.Tables[0], "Name", drUpdateRow, "");
                    var TokenID = GetRowValueInt(dstTokens.Tables[0], "ID", drUpdateRow, 0);

                    var NewTagID = 0;

                    Logger.WriteLog(string.Format("-----  Verarbeite Tag [{0}] mit Id [{1}]", TokenName, TokenID), Logger.ELogLevel.info);

                    // A one-row table with only a Name column is built per token. The tag ID is
                    // not copied but assigned by the database and returned through the ref
                    // argument.
                    var TagTable = new DataTable();
                    TagTable.Columns.Add("Name", typeof(string));

                    var TagRow = TagTable.NewRow();
                    TagTable.Rows.Add(TagRow);

                    TagRow["Name"] = TokenName;

                    if (!DataTable.InsertLine(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Tags" }, TagTable, ref NewTagID))
                        throw new Exception("Unable to create new tag!");

                    // Zero is rejected as well as negative IDs, because only a positive ID is
                    // accepted as a valid new key.
                    if (NewTagID <= 0)
                        throw new Exception("New tag has an id lower than 0!");

                    TagTranslationTable.Add(TokenID, NewTagID);
                }
                Logger.WriteLog(string.Format("---- Anzahl der neuen Tags ->  {0}...", TagTranslationTable.Count), Logger.ELogLevel.info);

                // With no tokens copied there are no relations to translate, so TokenRelations is
                // not read at all.
                if (TagTranslationTable.Count > 0)
                {
                    Logger.WriteLog(string.Format("----- Lese die bisherigen Beziehungen aus ..."), Logger.ELogLevel.info);


                    // The whole TokenRelations table is read once and scanned again for every tag.
                    // The work therefore grows with the number of tags times the number of
                    // relations.
                    DataSet dstTagRelations = DataTable.ReadTable(Connection, new Contracts.Publictypes.Database.Table() { Name = "TokenRelations" });

                    Logger.WriteLog(string.Format("----- Übernehme die entsprechenden Beziehungen in die Tabelle 'TagRelations' ab ..."), Logger.ELogLevel.info);

                    // Wir übernehmen nun die Beziehungen für alle neuen Tags
                    foreach (DictionaryEntry TranslationRow in TagTranslationTable)
                    {
                        Logger.WriteLog(string.Format("------  Stelle die Beziehung von Id {0} auf {1} um ...", TranslationRow.Key, TranslationRow.Value), Logger.ELogLevel.info);

                        // Tabelle vorbereiten
                        var RelationTable = new DataTable();
                        RelationTable.Columns.Add("TagID", typeof(int));
                        RelationTable.Columns.Add("AssociatedItemID", typeof(int));
                        RelationTable.Columns.Add("AssociatedItemType", typeof(int));

                        // Wir müssen nun die entsprechenden verknüpfungen extrahieren
                        foreach (DataRow drRelationRow in dstTagRelations.Tables[0].Rows)
                            if (GetRowValueInt(dstTagRelations.Tables[0], "TokenID", drRelationRow, 0) == Convert.ToInt32(TranslationRow.Key))
                            {
                                DataRow drNewRelationRow = RelationTable.NewRow();

                                RelationTable.Rows.Add(drNewRelationRow);

                                // Example: with the map {5 → 12}, a relation (TokenID 5, item 7,
                                // type 1) becomes a TagRelations row (TagID 12, item 7, type 1).
                                drNewRelationRow["TagID"] = Convert.ToInt32(TranslationRow.Value);
                                drNewRelationRow["AssociatedItemID"] = GetRowValueInt(dstTagRelations.Tables[0], "AssociatedItemID", drRelationRow, 0);
                                drNewRelationRow["AssociatedItemType"] = GetRowValueInt(dstTagRelations.Tables[0], "AssociatedItemType", drRelationRow, 0);
                            }

                        // Gefundene Beziehungen speichern
                        if (RelationTable.Rows.Count > 0)
                            if (!DataTable.InsertLine(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "TagRelations" }, RelationTable))
                                throw new Exception("Unable to create new tag relations!");
                    }
                }


                Logger.WriteLog("+++ Die Werte der Tabellen 'Tokens' und 'TokenRelations' erfolgreich umgezogen. +++", Logger.ELogLevel.info);
                return true;
            }
            catch (Exception exc)
            {
                // Rethrows unchanged, and Execute logs and wraps the exception.
                throw;
            }
        }

        /// <summary>
        /// Methode zum entfernen der veralteten Tabellen
        /// </summary>
        private bool RemoveTables(string ConnectionString)
        {
            try
            {
                // Ersten von allem muss die Datenbank überprüft werden
                var DataTable = new Finanzmanager.Database.Table();

                // Prüfung ob Tabelle 'Tokens' vorhanden ist
                if (DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Tokens" }))
                {
                    Logger.WriteLog("+++ Die Tabelle 'Tokens' existiert und wird nun entfernt ...", Logger.ELogLevel.info);

                    if (DataTable.DeleteTable(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Tokens" }) )
                    {
                        if (DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "Tokens" }))
                            throw new Exception("Unable to drop old table 'tokens'! Table still exists!");
                        
                    }
                    else
                        throw new Exception("Unable to drop old table 'tokens'");
                }

                // Prüfung ob Tabelle 'TokenRelations' vorhanden ist
                if (DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "TokenRelations" }))
                {
                    Logger.WriteLog("+++ Die Tabelle 'TokenRelations' existiert und wird nun entfernt ...", Logger.ELogLevel.info);
                   
                    if ( DataTable.DeleteTable(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "TokenRelations" }) ) 
                    {
                        if (DataTable.TableExists(ConnectionString, new Contracts.Publictypes.Database.Table() { Name = "TokenRelations" }))
                            throw new Exception("Unable to drop old table 'TokenRelations'! Table still exists!");

                    }
                    else
                        throw new Exception("Unable to drop old table 'TokenRelations'");
                }
                
                Logger.WriteLog("+++ Veralteten Tabellen wurden erfolgreich entfernt. +++", Logger.ELogLevel.info);


                return true;
            }
            catch (Exception exc)
            {
                // Rethrows unchanged so that Execute can add the version context.
                throw;
            }
        }
    }
}
