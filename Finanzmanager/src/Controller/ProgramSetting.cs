/*
 * Loads the program's settings from the XML file named by XmlSettingsFile into the settings
 * repository, works out which database file to open and its password, and picks the interface
 * language. Each dependency is resolved from the injected Unity container on every property
 * access, so IUContainer and XmlSettingsFile must both be set before any public method runs.
 * CheckDatabaseSettings reads the stored database path and, when that file is missing, shows a
 * modal choice to create, open or restore a database. It then loads the password and records it in
 * an encrypted side file next to the settings. ReadCommonSettings and CheckDatabaseSettings report
 * errors and return false, while GetLanguage passes them to its caller.
 */
using Finanzmanager.AES;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Controller.Database.General;
using Finanzmanager.DataAccess;
using Finanzmanager.Repositories;
using Finanzmanager.ViewModel.Control;
using Finanzmanager.ViewModel.Window;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// Keeps no data of its own beyond the container, the settings path and a disposal flag;
    /// everything it reads or writes lives in the objects it resolves.
    /// </summary>
    public class ProgramSetting : IDisposable
    {
        #region Defines

        /// <summary>
        /// Set by Dispose(bool); no other member reads it.
        /// </summary>
        private bool disposedValue;

        #endregion // Defines

        #region Dependencies

        /// <summary>
        /// Filled by Unity property injection when the instance is resolved from the container;
        /// every private property below goes through it, so an instance without a container fails
        /// on first use.
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }
        /// <summary>
        /// Resolved anew on each access; whether that yields the same instance each time depends on
        /// the container's registrations.
        /// </summary>
        private ILngRepository lng { get { return IUContainer.Resolve<ILngRepository>(); } }
        private Finanzmanager.Repositories.ProgramSetting ProgramSettings { get { return IUContainer.Resolve<Finanzmanager.Repositories.ProgramSetting>(); } }
        private IXml XMLClass { get { return IUContainer.Resolve<IXml>(); } }
        private DatabaseInfo DatabaseInfo { get { return IUContainer.Resolve<DatabaseInfo>(); } }
        /// <summary>
        /// Resolves the same type as ProgramSettings above.
        /// </summary>
        private Finanzmanager.Repositories.ProgramSetting ProgramSettingRepository { get { return IUContainer.Resolve<Finanzmanager.Repositories.ProgramSetting>(); } }
        /// <summary>
        /// Folder the open and save dialogs in MsgBoxSelectOpenDatabase start in.
        /// </summary>
        private string DatabaseDefaultDirectory { get { return IUContainer.Resolve<DatabaseFile>().DefaultDirectory; } }
        /// <summary>
        /// Path of the settings XML that every read and write in this class targets; its folder
        /// also receives the xdbpw.fm side file written by BackupDatabasePassword.
        /// </summary>
        public string XmlSettingsFile { get; set; }

        #endregion // Dependencies


        /// <summary>
        /// Copies the general settings from the XML into the repository, one value after another.
        /// The first value that fails to convert jumps to the catch, so earlier values stay
        /// assigned and later ones keep whatever they held before. Returns true only when every
        /// line succeeded.
        /// </summary>
        public bool ReadCommonSettings()
        {
            try
            {
                // Only a numeric Size replaces the application-wide DefaultFontSize resource;
                // otherwise the resource keeps its current value.
                if (Finanzmanager.Utilities.Common.IsNumeric(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Font", "Size")))
                {
                    // double.Parse uses the current culture, so a value like 12.5 needs the
                    // decimal separator of the system's regional settings.
                    Application.Current.Resources["DefaultFontSize"] = double.Parse(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Font", "Size"));
                }

                // #######################################################################################
                // read from settings file
#pragma warning disable format
                ProgramSettings.BackupByClose                     =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/BackupByClose", "Value").ToLower() == "true";
                ProgramSettings.BackupCompress                    =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/BackupCompress", "Value").ToLower() == "true";
                // Unlike the two lines above, this compares case-sensitively, so only exactly
                // "True" turns it on and "true" gives false.
                ProgramSettings.DisableAutoBackup                 =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/DisableAutoBackup", "Value") == "True";
                // Convert.ToInt32 gives 0 for a null string but throws FormatException for text
                // that is not an integer, which aborts the rest of the method.
                ProgramSettings.BackupMaxCounter                  = Convert.ToInt32(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/BackupCounterMax", "Value"));
                ProgramSettings.Backupname                        =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/BackupName", "Value");
                ProgramSettings.Backupintervall                   = Convert.ToInt32(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/BackupIntervall", "Value"));
                // Backup path and name are copied as stored, without checking that the folder
                // exists.
                ProgramSettings.BackupPath                        =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Backup/Backuppath", "Value");

                ProgramSettings.RevenueColor                      =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/ListView/Colors/Revenue", "Value");
                ProgramSettings.ExpenditureColor                  =              XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/ListView/Colors/Expenditure", "Value");

                // Chart
                ProgramSettings.AnimateCharts                     = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Chart/Animation", "IsEnabled"));
                ProgramSettings.ChartValueFontSize                = Convert.ToDouble(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Chart/ValueFontSize", "Value"));

                // Convert.ToBoolean accepts "True" or "False" in any letter case and returns false
                // for null, but throws for any other text.
                ProgramSettings.ExpandAllCategoriesInTreeView     = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/TreeView", "ExpandAllCategories"));
                ProgramSettings.ConsiderPreviousMonthProfit       = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/BankAccount", "ConsiderPreviousMonthProfit"));
                ProgramSettings.InitialAutoHide                   = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/View/Statistic", "InitialAutoHide"));
                ProgramSettings.ExactDaysBooking                  = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/RegularRecords", "ExactDaysBooking"));
                ProgramSettings.BookFullRangeOfRegularBooking     = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/RegularRecords", "BookFullRange"));
                ProgramSettings.ConsiderOffsetBookings            = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "ConsiderOffsetBookings"));
                ProgramSettings.OrderCategoriesByUtilization      = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "OrderCategoriesByUtilization"));
                // double.Parse throws for null, unlike the Convert calls above, so a missing
                // window size attribute ends the method in the catch.
                ProgramSettings.WindowSizeH                       = double.Parse(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "WindowSizeH"));
                ProgramSettings.WindowSizeW                       = double.Parse(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "WindowSizeW"));


                // Premium
                ProgramSettings.ShowGroupPanel                    = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Premium/ShowGroupPanel", "Value"));
                ProgramSettings.ShowDashboard                     = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Premium/ShowDashboard", "Value"));

                ProgramSettings.WebAppUser                        = XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Premium/WebApp", "User");
                // The WebApp password is stored encrypted; an empty attribute leaves
                // WebAppPassword unchanged rather than clearing it.
                string lEncrypted_password                        = XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Premium/WebApp", "Password");
                if(!string.IsNullOrEmpty(lEncrypted_password))
                {
                    using (var lOpenSSL = new OpenSSL())
                    {
                        ProgramSettings.WebAppPassword            = lOpenSSL.Decrypt(lEncrypted_password);
                    }
                }

                ProgramSettings.BookingTemplatesSearchPanelActive = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/BookingTemplates", "SearchPanel"));

                // Starts from Ask so that a missing or unparsable attribute still leaves a defined
                // value; TryParse only decides whether the attribute is read again and converted
                // with Enum.Parse.
                ProgramSettings.DocumentStorageLocation           = Finanzmanager.Repositories.ProgramSetting.EDocumentStorageLocation.Ask;
                if(Enum.TryParse(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "DocumentStorageLocation"), out Finanzmanager.Repositories.ProgramSetting.EDocumentStorageLocation tDSLocation))
                {
                    ProgramSettings.DocumentStorageLocation       = (Finanzmanager.Repositories.ProgramSetting.EDocumentStorageLocation)Enum.Parse(typeof(Finanzmanager.Repositories.ProgramSetting.EDocumentStorageLocation), XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "DocumentStorageLocation"));
                }

                // Same pattern as the storage location, with Default as the fallback workspace.
                ProgramSettings.DefaultWorkspace                  = Finanzmanager.Repositories.ProgramSetting.EWorkspace.Default;
                if (Enum.TryParse(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "DefaultWorkspace"), out Finanzmanager.Repositories.ProgramSetting.EWorkspace tDefaultWorkspace))
                {
                    ProgramSettings.DefaultWorkspace              = (Finanzmanager.Repositories.ProgramSetting.EWorkspace)Enum.Parse(typeof(Finanzmanager.Repositories.ProgramSetting.EWorkspace), XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "DefaultWorkspace"));
                }

                ProgramSettings.ShowBalancePerBooking             = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "ShowBalancePerBooking"));
                ProgramSettings.ShowBalanceForBalanceBankAccount  = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Common", "ShowBalanceForBalanceBankAccount"));

                // Views
                ProgramSettings.ShowDetailedTooltip               = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/View/Bookings", "ShowDetailedTooltip"));
                ProgramSettings.RememberHighlightedBookingsInBookingsView = Convert.ToBoolean(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/View/Bookings", "RememberHighlightedBookings"));
#pragma warning restore format

                return true;
            }
            catch (Exception ex)
            {
                // Wraps the original exception in one whose localized message advises deleting the
                // settings file, with the German text as the default passed to the language
                // lookup; it is shown as a warning and then handed to the global handler.
                ex = Common.CreateNewException(lng.GetValue("ProgramSettingss", "LoadXmlErr", "Leider ist beim Laden der Einstellungen ein Fehler aufgetreten." + Environment.NewLine +
                                                                                                                             "Falls dieser Fehler erneut auftritt, so löschen Sie bitte die ''Einstellungen.xml'' im Programmverzeichnis." + Environment.NewLine +
                                                                                                                             "Anschließend wird diese Datei neu erstellt und mit Standardwerten gefüllt."), ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Makes sure a database file and its password are known before the program goes on.
        /// Returns false when the user leaves the database dialog without a successful action or
        /// when anything throws; otherwise DatabaseInfo holds the file and the password.
        /// </summary>
        public bool CheckDatabaseSettings()
        {
            try
            {
                if (!GetDatabasePath())
                {
                    // When the dialog returns true, DatabaseInfo.File and, for a new database, the
                    // password are already set; they are passed to SaveDatabaseInfoToXml together
                    // with the file's name and the encrypted password.
                    if (MsgBoxSelectOpenDatabase())
                    {
                        IUContainer.Resolve<DatabaseFile>().SaveDatabaseInfoToXml(IUContainer.Resolve<DatabaseFile>().GetXmlPath(DatabaseInfo.File), new FileInfo(DatabaseInfo.File).Name, DatabaseInfo.GetEncryptedPassword());
                    }
                    else { return false; }
                }

                // An existing Key attribute is decrypted into the password and overrides any value
                // the dialog set; without it the password becomes empty and an empty Key is
                // written so the attribute exists from then on.
                if (XMLClass.AttributeExists(XmlSettingsFile, "Finanzmanager/Settings/Database", "Key"))
                {
                    DatabaseInfo.Password = DatabaseInfo.GetDencryptedPassword(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Key"));
                }
                else
                {
                    DatabaseInfo.Password = "";
                    XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Key", "");
                }

                // Runs on every successful check; BackupDatabasePassword returns early for an
                // empty encrypted password and writes only when the file and password pair is not
                // yet recorded.
                BackupDatabasePassword(DatabaseInfo.File, DatabaseInfo.GetEncryptedPassword());

                return true;
            }
            catch (Exception ex)
            {
                ex = Common.CreateNewException(lng.GetValue("ProgramSettingss", "LoadXmlErr", "Leider ist beim Laden der Einstellungen ein Fehler aufgetreten." + Environment.NewLine +
                                                                                                                             "Falls dieser Fehler erneut auftritt, so löschen Sie bitte die ''Einstellungen.xml'' im Programmverzeichnis." + Environment.NewLine +
                                                                                                                             "Anschließend wird diese Datei neu erstellt und mit Standardwerten gefüllt."), ex);
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Returns the Theme Key attribute as read; only an exception falls back to "ClassicGray",
        /// so a value returned without an exception is passed on unchanged, even if empty.
        /// </summary>
        public string GetThemeKey()
        {
            try
            {
                return XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Theme", "Key");
            }
            catch (Exception) { return "ClassicGray"; }
        }

        /// <summary>
        /// Chooses the language, stores it in ProgramSettings.Language and returns it. A stored
        /// value that does not have the letters-hyphen-letters form is replaced in the file by the
        /// language reader's default. Every exception is rethrown to the caller.
        /// </summary>
        public string GetLanguage()
        {
            try
            {
                // The instance resolved here with the settings path as constructor argument is not
                // kept; the reads below go through XMLClass.
                IUContainer.Resolve<IXml>(new ParameterOverride("Path", XmlSettingsFile));

                string Language = XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Language", "Value");
                // Pattern: two word characters, one or more hyphens, two word characters, ignoring
                // case. "de-DE" and "en-us" match, while "deu-DE", "de" and an empty string do
                // not.
                var regex = new System.Text.RegularExpressions.Regex("^(\\w){2}(-)+(\\w){2}$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                //  Sprache muss immer xx-xx sein.Deshalb wird geprüft ob der Attributwert dem Format entspricht: http://stackoverflow.com/questions/16465758/asp-net-regular-expression-validator-language-culture-format
                if (regex.IsMatch(Language) == false)
                {
                    // Writes the default back so the next start reads a valid value.
                    ProgramSettings.Language = IUContainer.Resolve<IXmlLanguageReader>().DefaultLanguage;                    
                    XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Language", "Value", ProgramSettings.Language);
                }   
                else
                {
                    //  Wenn eine Leere Sprache enthalten ist Standardsprache setzen
                    if (string.IsNullOrWhiteSpace(Language) == true)
                    {
                        //  Standardsprache muss im ”Settings.xml”-File gesetzt werden.
                        if (string.IsNullOrWhiteSpace(IUContainer.Resolve<IXmlLanguageReader>().DefaultLanguage) == false)
                        {
                            IUContainer.Resolve<IXml>().WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Language", "Value", IUContainer.Resolve<IXmlLanguageReader>().DefaultLanguage);
                        }
                        ProgramSettings.Language = IUContainer.Resolve<IXmlLanguageReader>().DefaultLanguage;
                    }
                    else //  Sprache ist im Settings.xml definiert und im korrekten Format
                    {
                        // A well-formed value is taken as is, without checking that the language
                        // file contains it.
                        ProgramSettings.Language = Language;
                    }
                }
                return ProgramSettings.Language;
            }
            catch { throw; }
        }

        #region Private Functions
        /// <summary>
        /// Reads the database path into DatabaseInfo.File and returns true only when that file
        /// exists. A missing or empty Path attribute is written as empty and yields false, which
        /// makes CheckDatabaseSettings open the selection dialog.
        /// </summary>
        private bool GetDatabasePath()
        {
            if (XMLClass.AttributeExists(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path") && XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path") != "")
            {
                // In the mobile version the stored path is passed to ReplaceString with the
                // #mobileDevice# token and the db folder under the startup path; otherwise it is
                // used as stored.
                DatabaseInfo.File = App.IsMobileVersion ? Common.ReplaceString(XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path"), "#mobileDevice#", Path.Combine(App.ApplicationStartupPath, "db")) : XMLClass.ReadValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path");
                // DatabaseInfo.File keeps the path even when the file is absent.
                return (File.Exists(DatabaseInfo.File));
            }
            else
            {
                XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path", "");
                return false;
            }
        }

        /// <summary>
        /// Shows a modal choice between creating, opening or restoring a database and returns
        /// whether the action run succeeded. Result is captured by all three actions and read after
        /// the dialog closes, so it reflects the last action run; closing without running one
        /// returns false.
        /// </summary>
        private bool MsgBoxSelectOpenDatabase()
        {
            bool Result = false;

            Action<object> ActionOpen = (Parameter) =>
            {
                // Opening only sets the file; the password is then taken from the Key attribute in
                // CheckDatabaseSettings.
                var FD = new Microsoft.Win32.OpenFileDialog
                {
                    InitialDirectory = DatabaseDefaultDirectory,
                    Filter = lng.GetValue("Global", "Database", "Datenbank") + " (*.db3)|*.db3",
                    FileName = "",
                    FilterIndex = 1,
                    RestoreDirectory = true
                };

                if (FD.ShowDialog() == true)
                {
                    DatabaseInfo.File = FD.FileName;
                    Result = true;
                }
                else { Result = false; }
            };

            // Creates a database at a chosen path. Parameter is the backup file's FileInfo when
            // called from ActionBackup; that blocks choosing the backup itself as the target and
            // makes CreateDatabase's second argument false.
            Action<object> ActionNew = (Parameter) =>
            {
                var FD = new Microsoft.Win32.SaveFileDialog
                {
                    InitialDirectory = DatabaseDefaultDirectory,
                    Filter = lng.GetValue("Global", "Database", "Datenbank") + " (*.db3)|*.db3",
                    FilterIndex = 1,
                    RestoreDirectory = true
                };

                if (FD.ShowDialog() == true)
                {
                    //  Prüfen ob der Ordnder existiert und gegebenenfalls erstellen !!
                    DatabaseFile.VerifyDatabaseLocation(FD.FileName);

                    //  Wenn Datenbank existiert dann diese löschen
                    if (File.Exists(FD.FileName))
                    {
                        try
                        {
                            // The Parameter comes as most recent DB
                            if (Parameter != null && Parameter is FileInfo && (Parameter as FileInfo).FullName.Equals(FD.FileName))
                                throw new NotSupportedException("Target cannot be the same as backup file!");
                            File.Delete(FD.FileName);
                        }
                        catch (Exception ex)
                        {
                            App.GlobalExceptionHandler(Common.CreateNewException(lng.GetValue("ProgramSettings", "CreateNewError", "Beim Ersetzen der Datenbank ist ein Fehler aufgetreten."), ex), true);
                            Result = false;
                            return;
                        }
                    }

                    // Set before creation, so a failed CreateDatabase still leaves
                    // DatabaseInfo.File pointing at the new path.
                    DatabaseInfo.File = FD.FileName;

                    // The success of the creation and the password given for the new database,
                    // which CheckDatabaseSettings then stores encrypted in the settings.
                    (bool lCreated, string lPassword) = IUContainer.Resolve<Database.General.Database>().CreateDatabase(DatabaseInfo.File, !(Parameter is FileInfo));
                    if (!lCreated)
                    {
                        Result = false;
                        return;
                    }

                    DatabaseInfo.Password = lPassword;
                    Result = true;
                }
                else { Result = false; }
            };

            // Restores a .db3 or .gz backup: the user picks it, is asked to name the new database,
            // ActionNew creates that database with the backup's FileInfo as parameter, and only if
            // creation succeeded does RestoreBackup fill it. Result ends as the restore's outcome.
            Action<object> ActionBackup = (Parameter) =>
            {
                var FD = new Microsoft.Win32.OpenFileDialog
                {
                    InitialDirectory = DatabaseDefaultDirectory,
                    Filter = lng.GetValue("Global", "Database", "Datenbank") + " (*.db3, *.db3.gz)|*.db3;*.gz",
                    FileName = "",
                    FilterIndex = 1,
                    RestoreDirectory = true
                };

                if (FD.ShowDialog() == true)
                {
                    App.ShowMsgBox("Wie soll Ihre neue Datenbank heißen?", MessageBoxButton.OK, MessageBoxImage.Question);
                    ActionNew(new FileInfo(FD.FileName));
                    if (Result)
                    {
                        using (DatabaseFile DBFile = IUContainer.Resolve<DatabaseFile>())
                        {
                            // The DatabaseFile resolved for the restore is disposed right after
                            // it.
                            Result = DBFile.RestoreBackup(FD.FileName);
                        }
                    }
                }
                else { Result = false; }
            };

            // The dialog title is passed as the name constructor argument when the box is
            // resolved.
            var MultipleChoice = IUContainer.Resolve<MultipleChoiceBox>(new ParameterOverride("name", lng.GetValue("ProgramSettings", "Title", "Datenbankverwaltung")));
            var WinController = new Classes.Helper.View.WindowController();

            MultipleChoice.QuestionFieldWith = 600;
            MultipleChoice.Question = lng.GetValue("ProgramSettings", "LblContent", "Es wurde keine Datenbank gefunden." + Environment.NewLine +
                                              "Um eine neue Datenbank anzulegen, benutzen Sie bitte die Schaltfläche ''Neue Datenbank anlegen''." + Environment.NewLine +
                                              "Wenn Sie eine bestehende Datenbank öffnen möchten, nutzen Sie bitte die Schaltfläche ''Datenbank öffnen''." + Environment.NewLine +
                                              "Die Schaltfläche ''Beenden''schließt das Programm.");
            MultipleChoice.ButtonOrientation = Orientation.Horizontal;
            // Each button carries its WindowResults value and runs its action through
            // IndividualCommand.
            MultipleChoice.Buttons.Add(new List<MultipleChoiceButton>
            {
                new MultipleChoiceButton(Enums.WindowResults.New, lng.GetValue("ProgramSettings", "BtnNewDB", "Neue Datenbank anlegen")) { MinHeight = 30, IndividualCommand = ActionNew },
                new MultipleChoiceButton(Enums.WindowResults.Open, lng.GetValue("ProgramSettings", "BtnOpenDB", "Datenbank öffnen")) { MinHeight = 30, IndividualCommand = ActionOpen },
                new MultipleChoiceButton(Enums.WindowResults.RestoreBackup, lng.GetValue("ProgramSettings", "BtnRestoreDB", "Backup verwenden")) { MinHeight = 30, IndividualCommand = ActionBackup }
            });

            // Blocks until the dialog closes; only then is Result read.
            WinController.ShowDialog(MultipleChoice);

            return Result;
        }

        /// <summary>
        /// Replaces the content or returns the decrypted content if it exists.
        /// </summary>
        /// <param name="File">Full path to the file</param>
        /// <param name="Content">Content to write if WriteContent = true; else the file content</param>
        /// <param name="WriteContent">Indicates whether the file content is to write or the decrypted content of the file should be returned</param>
        /// <returns>
        /// True if Content has been returned or if the file was written.
        /// For WriteContent = false whether the Content is returned, true returned, false indicates no content has been returned.
        /// </returns>
        private bool ManageBackupDatabasePasswordContent(string File, ref string Content, bool WriteContent = false)
        {
            // Every exception, including a failed decryption, ends in false through the catch
            // below.
            try
            {
                // In read mode a missing file means there is nothing to return; in write mode
                // OpenOrCreate creates it.
                if (!System.IO.File.Exists(File) && !WriteContent)
                    return false;

                var fs = new FileStream(File, FileMode.OpenOrCreate);
                if (!WriteContent)
                {
                    // The reader detects the encoding from a byte order mark; the text read is the
                    // encrypted form and is decrypted only after both streams are closed.
                    var sr = new StreamReader(fs, true);

                    Content = sr.ReadToEnd();

                    sr.Close();
                    fs.Close();

                    Content = new OpenSSL().Decrypt(Content);
                }
                else
                {
                    var sw = new StreamWriter(fs);

                    // The file receives only the encrypted form of Content, never the plain XML.
                    sw.Write(new OpenSSL().Encrypt(Content));

                    sw.Close();
                    fs.Close();
                }
                return true;
            }
            catch (Exception) { return false; }
        }

        /// <summary>
        /// Records which database files use a given encrypted password in xdbpw.fm beside the
        /// settings file, read and written encrypted through ManageBackupDatabasePasswordContent.
        /// The XML holds pw elements, each with an aes child for the password and a file child
        /// listing database paths separated by '|'. Every error is swallowed, so this never
        /// interrupts CheckDatabaseSettings.
        /// </summary>
        private void BackupDatabasePassword(string Database, string Password)
        {
            try
            {
                if (string.IsNullOrEmpty(Password))
                    return;

                FileInfo fi = new FileInfo(XmlSettingsFile);
                // No side file is written when the settings file's folder does not exist.
                if (fi == null || fi.DirectoryName == null || !Directory.Exists(fi.DirectoryName))
                    return;

                string DatabasePasswordXML = Path.Combine(fi.DirectoryName, "xdbpw.fm");

                XDocument xDBPW = null;
                // A missing, undecryptable or malformed side file falls back to an empty dbpw
                // document, so the next write starts from it and drops any entries that could not
                // be read.
                try
                {
                    string content = string.Empty;
                    if (!ManageBackupDatabasePasswordContent(DatabasePasswordXML, ref content))
                        throw new Exception("[ManageBackupDatabasePasswordContent] konnte nichts einlesen.");

                    xDBPW = XDocument.Parse(content);
                }
                catch (Exception) { xDBPW = XDocument.Parse("<?xml version='1.0' encoding='utf-8'?><dbpw version='1.0'></dbpw>"); }

                bool existed = false;
                foreach (XElement ele in xDBPW.Root.Elements())
                {
                    // Only pw elements whose aes text equals the password exactly and whose file
                    // list is non-empty count; a matching password with an empty list is skipped,
                    // and a new pw element is added instead.
                    if (ele.Element("aes") != null && !string.IsNullOrEmpty(ele.Element("aes").Value) && string.Equals(ele.Element("aes").Value, Password) &&
                        ele.Element("file") != null && !string.IsNullOrEmpty(ele.Element("file").Value))
                    {
                        // For a list "C:\a.db3|D:\b.db3" and Database "c:\A.db3", the
                        // case-insensitive match returns at once without writing; for "E:\c.db3"
                        // the list becomes "C:\a.db3|D:\b.db3|E:\c.db3" and is written.
                        var files = ele.Element("file").Value.Split('|').ToList();
                        foreach (var ldb in files)
                            if (string.Equals(ldb, Database, StringComparison.CurrentCultureIgnoreCase))
                            {
                                existed = true;
                                return;
                            }

                        files.Add(Database);
                        // Empty entries, such as those from a doubled or trailing '|', are dropped
                        // when the list is joined again.
                        ele.Element("file").Value = string.Join("|", files.Where(ldb => !string.IsNullOrEmpty(ldb)).Select(ldb => ldb));

                        string content = xDBPW.ToString();
                        ManageBackupDatabasePasswordContent(DatabasePasswordXML, ref content, true);

                        existed = true;
                    }
                }

                // No pw element matched: a new one holding this password and path is appended and
                // the file written.
                if (!existed)
                {
                    xDBPW.Root.Add(new XElement("pw", new XElement("aes", Password), new XElement("file", Database)));

                    string content = xDBPW.ToString();
                    ManageBackupDatabasePasswordContent(DatabasePasswordXML, ref content, true);
                }
            }
            catch (Exception) { }
        }
        #endregion // Private Functions

        #region IDisposable Support
        /// <summary>
        /// Only marks the instance disposed; nothing is released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion // IDisposable Support

    }
}
