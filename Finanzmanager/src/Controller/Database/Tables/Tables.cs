/*
 * Creates, checks and drops database tables through the ITable service, resolving ITable, the XML
 * schema reader and settings from the injected Unity container on each call. A table definition
 * arrives as an XmlTable schema read from ProgramSetting.XmlTableSchemaStream, as a ready Table
 * object, or as a bare name or schema key. CheckTables walks every schema in that stream and
 * creates each table that TableExists reports missing. If a creation fails, it deletes that table
 * and sets ApplicationExitCode. Most methods show a localized message, report to
 * App.GlobalExceptionHandler and return false. The XmlTable and Table overloads of TableExists
 * instead rethrow after reporting.
 */
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Repositories;
using System;
using System.Collections.Generic;
using System.Data;
using Microsoft.Practices.Unity;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.Classes.Functions;
using System.Windows;

namespace Finanzmanager.Controller.Database.Tables
{
    public class Tables
    {
        #region DI

        /// <summary>
        /// Set by Unity property injection; every member below resolves its services through it, so
        /// it must be set before any call.
        /// </summary>
        [Dependency]
        public Microsoft.Practices.Unity.IUnityContainer IUContainer { set; get; }

        private ILngRepository lng => IUContainer.Resolve<ILngRepository>();
        private DataAccess.DatabaseInfo DatabaseInfo => IUContainer.Resolve<DataAccess.DatabaseInfo>();

        #endregion DI

        /// <summary>
        /// Creates a Table in a Database or if exists clear the table
        /// </summary>
        /// <param name="TableInfo"></param>
        /// <param name="Connection"></param>
        /// <returns></returns>
        public bool CreateTable(Contracts.Publictypes.Xml.XmlTable TableInfo, string Connection)
        {
            try
            {
                // Converts the XML schema into a container-resolved Table. The name and
                // primary-key settings are copied, and every column and default row is rebuilt as
                // a new object before the whole Table goes to ITable.
                var ctble = IUContainer.Resolve<ITable>();
                var table = IUContainer.Resolve<Contracts.Publictypes.Database.Table>();

                table.CreatePrimaryKey = TableInfo.CreatePrimaryKey;
                table.Name = TableInfo.Name;
                table.PrimaryKey = TableInfo.PrimaryKey;

                foreach (Contracts.Publictypes.TableColumn Column in TableInfo.Columns)
                {
                    var tablecolum = new Contracts.Publictypes.TableColumn
                    {
                        Name = Column.Name,
                        Typ = Column.Typ
                    };
                    table.Columns.Add(tablecolum);
                }

                foreach (Contracts.Publictypes.TableRowContent DefaultContent in TableInfo.DefaultContent)
                {
                    var tbrowcontent = new Contracts.Publictypes.TableRowContent();
                    // Default rows are copied cell by cell, keeping ColumnName, Value and Typ, and
                    // are passed to ITable together with the columns.
                    foreach (Contracts.Publictypes.TableRowContent.Content Newcontent in DefaultContent.RowContent)
                    {
                        var newcontent = new Contracts.Publictypes.TableRowContent.Content
                        {
                            ColumnName = Newcontent.ColumnName,
                            Value = Newcontent.Value,
                            Typ = Newcontent.Typ
                        };
                        tbrowcontent.RowContent.Add(newcontent);
                    }

                    table.DefaultContent.Add(tbrowcontent);
                }

                // The result of ITable.CreateTable is returned as is; only exceptions are turned
                // into the localized message.
                return ctble.CreateTable(Connection, table);
            }
            catch (Exception ex)
            {
                // #Placeholder# in the localized text is replaced by the table name, and the
                // caught exception goes into Common.CreateNewException, before the result is shown
                // and reported.
                ex = Common.CreateNewException(lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#", TableInfo.Name),ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Creates a Table in a Database or if exists clear the table
        /// </summary>
        /// <param name="TableInfo"></param>
        /// <param name="Connection"></param>
        /// <returns></returns>
        public bool CreateTable(Contracts.Publictypes.Database.Table TableInfo, string Connection)
        {
            try
            {
                var ctble = IUContainer.Resolve<ITable>();

                // Unlike the XmlTable overload, the caller's Table object goes to ITable directly,
                // without copying.
                var Success = ctble.CreateTable(Connection, TableInfo);
                return Success;
            }
            catch (Exception ex)
            {
                ex = Common.CreateNewException(lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#", TableInfo.Name),ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Creates a Table in a Database or if exists clear the table
        /// </summary>
        /// <param name="SchemaKey"></param>
        /// <param name="Connection"></param>
        /// <param name="Name"> Alternative name. If it is used the schemakey du not applies. Default is null</param>
        /// <returns></returns>
        public bool CreateTable(string SchemaKey, string Connection, string Name = null)
        {
            try
            {
                var ctble = IUContainer.Resolve<ITable>();
                var xTable = IUContainer.Resolve<IXmlTableReader>();
                Contracts.Publictypes.Xml.XmlTable Xmltable = null;
                var SettingRep = IUContainer.Resolve<Repositories.ProgramSetting>();

                // Looks up SchemaKey in the shared schema stream. A missing entry, or one without
                // a name, ends in the exception below.
                Xmltable = xTable.GetTableSchema(SettingRep.XmlTableSchemaStream, SchemaKey);

                if (Xmltable != null && !string.IsNullOrEmpty(Xmltable.Name))
                {
                    // A non-blank Name replaces the schema's table name, so one schema can create
                    // differently named tables. Null, empty or whitespace names keep the schema
                    // name.
                    if (Name != null && !string.IsNullOrWhiteSpace(Name))
                    {
                        Xmltable.Name = Name;
                    }

                    // The XmlTable overload catches its own errors and returns false, so only
                    // failures before this call reach the catch below.
                    return CreateTable(Xmltable, Connection);

                }

                throw new Exception("Schemekey not found!");

            }
            catch (Exception ex)
            {
                // The message names the table by Name when it is non-blank, otherwise by
                // SchemaKey; for example, CreateTable("Accounts", conn, "Accounts2") reports
                // Accounts2.
                ex = Common.CreateNewException(lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#", Convert.ToString(Name != null && !string.IsNullOrWhiteSpace(Name) ? Name : SchemaKey)),ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }

        }

        /// <summary>
        /// Checks if a table exists
        /// </summary>
        /// <param name="TableInfo"></param>
        /// <param name="Connection"></param>
        /// <returns></returns>
        public bool TableExists(Contracts.Publictypes.Xml.XmlTable TableInfo, string Connection)
        {
            try
            {
                var tablechk = IUContainer.Resolve<ITable>();
                var table = new Contracts.Publictypes.Database.Table();

                // Only the name is filled in, because the name is all this check hands to
                // ITable.TableExists.
                table.Name = TableInfo.Name;

                return tablechk.TableExists(Connection, table);

            }
            catch (Exception ex)
            {
                // Unlike the string overload, this one rethrows the original exception after
                // reporting it.
                ex = new Exception(lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#","''" + TableInfo.Name + "''"), ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
                throw;
            }
        }

        /// <summary>
        /// Checks if a table exists
        /// </summary>
        /// <param name="TableInfo"></param>
        /// <param name="Connection"></param>
        /// <returns></returns>
        public bool TableExists(Contracts.Publictypes.Database.Table TableInfo, string Connection)
        {
            try
            {
                var tablechk = IUContainer.Resolve<ITable>();

                // Errors are shown and reported, then rethrown, so the caller receives the
                // exception after the message box.
                return tablechk.TableExists(Connection, TableInfo);
            }
            catch (Exception ex)
            {
                ex = new Exception(lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#", "''" + TableInfo.Name + "''"), ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
                throw;
            }
        }

        /// <summary>
        /// Checks if a table exists
        /// </summary>
        /// <param name="Tablename"></param>
        /// <param name="Connection"></param>
        /// <returns></returns>
        public bool TableExists(string Tablename, string Connection)
        {
            try
            {
                var tablechk = IUContainer.Resolve<ITable>();
                var table = new Contracts.Publictypes.Database.Table
                {
                    Name = Tablename
                };

                // Here an error returns false instead of rethrowing, so false can mean either a
                // missing table or a failed check.
                return tablechk.TableExists(Connection, table);

            }
            catch (Exception ex)
            {
                ex = new Exception(lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#", "''" + Tablename + "''"), ex);
                App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Check all datenbase tables and if not exist create the table
        /// </summary>
        /// <param name="Database"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public bool CheckTables(string Database = null, string Password = null)
        {
            try
            {
                // Without a Database argument the current DatabaseInfo connection is used. With
                // one, a connection string is built from Database and Password, so a file other
                // than the open one can be checked.
                var Connection = string.IsNullOrEmpty(Database) ? DatabaseInfo.GetConnectionString() : DatabaseInfo.GetConnectionString(Database, Password);
                var tble = IUContainer.Resolve<ITable>();
                var xTable = IUContainer.Resolve<IXmlTableReader>();
                var settingrespo = IUContainer.Resolve<Repositories.ProgramSetting>();

                var XmlTable = new List<Contracts.Publictypes.Xml.XmlTable>();

                // A missing schema stream sets ApplicationExitCode to 112 before throwing; the
                // catch below then shows the error and returns false.
                if (settingrespo.XmlTableSchemaStream == null)
                {
                    settingrespo.ApplicationExitCode = 112;
                    throw new Exception("Missing stream! [Code:112]");
                }

                XmlTable = xTable.GetAllTableSchema(settingrespo.XmlTableSchemaStream);


                foreach (var table in XmlTable)
                {
                    // CreateTable runs only when TableExists reports the table missing. An
                    // exception from TableExists has already been shown there before it reaches
                    // the catch below.
                    if (!TableExists(table, Connection) && !CreateTable(table, Connection))
                    {
                        // A table whose creation failed is deleted, the exit code is set to 113
                        // and checking stops. Tables handled earlier in the loop are left as they
                        // are.
                        tble.DeleteTable(Connection, new Contracts.Publictypes.Database.Table { Name = table.Name });

                        settingrespo.ApplicationExitCode = 113;
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                // The original message is appended to the localized one, and ex is kept as the
                // inner exception.
                ex = new Exception(lng.GetValue("TabellenVerwalten","CheckTablesError","Beim prüfen der Datenbankstruktur ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, ex);
                App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        public bool Drop(string Connection, string Table)
        {
            try
            {
                // A null or empty table name counts as nothing to drop and returns true without
                // calling ITable.
                if (string.IsNullOrEmpty(Table))
                    return true;

                var droptable = IUContainer.Resolve<ITable>();
                var tablee = new Contracts.Publictypes.Database.Table { Name = Table };

                return droptable.DeleteTable(Connection, tablee);

            }
            catch (Exception ex)
            {
                // Failures while dropping are shown with the table name and reported, and the
                // method returns false.
                ex = Common.CreateNewException(lng.GetValue("TabellenVerwalten", "DeleteTable", "Beim Löschen der Tabelle #Placeholder# ist ein Fehler aufgetreten.").ReplaceString("#Placeholder#",Table),ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }
    }
}
