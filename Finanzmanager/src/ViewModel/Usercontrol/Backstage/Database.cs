/*
 * Backs the database page of the backstage view: backup settings, creating, choosing and restoring
 * backups, compressing the database and changing its password. Each backup property reads and
 * writes the shared ProgramSetting object, saves the value with WriteValueToXml under
 * Finanzmanager/Settings/Backup and then raises PropertyChanged. The constructor builds the
 * command table and subscribes to ProgramSetting and DatabaseInfo change events, so changes made
 * elsewhere reach the bindings here. Every button routes to CommandFired, which switches on the
 * string form of the command argument and hands the database work to DatabaseFile or the database
 * controller resolved from the container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Threading.Tasks;

using Microsoft.Win32;
using Microsoft.Practices.Unity;

using Finanzmanager.Classes.Functions;
using Finanzmanager.Controller;
using Finanzmanager.Controller.Database.General;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.View.Window;
using Finanzmanager.ViewModel.Window;
using Common = Finanzmanager.Classes.Functions.Common;
using PasswordBox = Finanzmanager.ViewModel.Window.PasswordBox;

namespace Finanzmanager.ViewModel.Usercontrol.Backstage
{
    /// <summary>
    /// View model for the database page; the backup settings have no fields of their own and pass
    /// through to ProgramSetting.
    /// </summary>
    public class Database : WorkspaceBase
    {
        #region constructors

        #region public

        /// <summary>
        /// Commands must exist before the view binds to them, and the two subscriptions re-raise
        /// derived properties when the settings or the open database change.
        /// </summary>
        public Database(string name, bool preRender, IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            CreateCommands();
            ProgramSetting.PropertyChanged += ProgramSettings_Changed;
            DatabaseInfo.PropertyChanged   += DatabaseInfo_Changed;
        }

        #endregion public

        #endregion constructors

        #region properties

        #region public

        /// <summary>
        ///  <remarks> holds the backup path </remarks>
        /// </summary>
        public string BackupPath
        {
            // Reads straight from ProgramSetting, so a value changed elsewhere shows here without
            // a local copy.
            get => ProgramSetting.BackupPath;
            set
            {
                // The order is fixed: in-memory setting first, then the XML file, then the
                // notification, so bound controls re-read a value that is already stored.
                ProgramSetting.BackupPath = value;
                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/Backuppath", "Value", Convert.ToString(value));
                // If ProgramSetting raises its own PropertyChanged, ProgramSettings_Changed raises
                // the same name once more, which is harmless for bindings.
                OnPropertyChanged(nameof(BackupPath));
            }
        }

        /// <summary>
        ///  <remarks> holds the backup file name </remarks>
        /// </summary>
        public string BackupName
        {
            get => ProgramSetting.Backupname;
            set
            {
                ProgramSetting.Backupname = value;
                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/BackupName", "Value", Convert.ToString(value));
                OnPropertyChanged(nameof(BackupName));
            }
        }

        /// <summary>
        ///  <remarks> holds the selectable values for cboBackupInterval </remarks>
        /// </summary>
        public List<int> AvailableIntervall => new List<int> { 1, 2, 3, 4, 5, 6, 7, 14, 21, 28 };

        /// <summary>
        ///  <remarks> the backup intervall in days </remarks>
        /// </summary>
        public int Backupintervall
        {
            get => ProgramSetting.Backupintervall;
            set
            {
                ProgramSetting.Backupintervall = value;

                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/BackupIntervall", "Value", Convert.ToString(value));
                OnPropertyChanged(nameof(Backupintervall));
            }
        }

        /// <summary>
        ///  <remarks> backup by close or not </remarks>
        /// </summary>
        public bool BackupByClose
        {
            get => ProgramSetting.BackupByClose;
            set
            {
                ProgramSetting.BackupByClose = value;

                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/BackupByClose", "Value", Convert.ToString(value));
                OnPropertyChanged(nameof(BackupByClose));
            }
        }

        /// <summary>
        ///  <remarks> contains the value for count of saved backups </remarks>
        /// </summary>
        public decimal BackupMaxCounter
        {
            get => ProgramSetting.BackupMaxCounter;
            set
            {
                ProgramSetting.BackupMaxCounter = value;

                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/BackupCounterMax", "Value", Convert.ToString(value));
                OnPropertyChanged(nameof(BackupMaxCounter));
            }
        }

        /// <summary>
        ///  <remarks> should the backup be compressed? </remarks>
        /// </summary>
        public bool BackupCompress
        {
            get => ProgramSetting.BackupCompress;
            set
            {
                ProgramSetting.BackupCompress = value;

                // Schreiben
                WriteValueToXml("Finanzmanager/Settings/Backup/BackupCompress", "Value", Convert.ToString(value));
                OnPropertyChanged(nameof(BackupCompress));
            }
        }

        /// <summary>
        ///  <remarks> returns all fileinformations about found backup files </remarks>
        /// </summary>
        public List<FileInfo> Backupfiles => Resolve<DatabaseFile>().GetAllBackupFiles();

        /// <summary>
        ///  <remarks> the file paht of the backup that should be restored </remarks>
        /// </summary>
        public string RestoreFilePath
        {
            get => _RestoreFilePath;
            set
            {
                _RestoreFilePath = value;
                OnPropertyChanged(nameof(RestoreFilePath));
            }
        }

        /// <summary>
        /// Empty text when no database info is present.
        /// </summary>
        public string DatabaseVersion => (DatabaseInfo != null) ? DatabaseInfo.Database.Version.ToString() : "";

        /// <summary>
        /// Formatted by GetFileSize from the current database file path.
        /// </summary>
        public string DatabaseSize => Utilities.Common.GetFileSize(DatabaseInfo.File);

        /// <summary>
        /// The third argument of GetValue is the text used when the language file has no entry.
        /// </summary>
        public string ProtectedMessage => (IsProtected) ? lng.GetValue("Database", "DatabaseProteced", "Datenbank ist passwortgeschützt!") : lng.GetValue("Database", "DatabaseNotProtected", "Datenbank nicht passwortgeschützt!");

        /// <summary>
        /// A database counts as protected when its stored password is non-empty.
        /// </summary>
        public bool IsProtected => !string.IsNullOrEmpty(DatabaseInfo.Password);
        #endregion public

        #endregion properties

        #region events

        #region private

        /// <summary>
        ///  <remarks> connected to PropertyChanged Event of ProgramSetting </remarks>
        /// </summary>
        /// <param name="sender">class</param>
        /// <param name="e">Args</param>
        private void ProgramSettings_Changed(object sender, PropertyChangedEventArgs e)
        {
            // Property names pass through unchanged, so a binding here refreshes only when the
            // ProgramSetting name matches a property of this class.
            OnPropertyChanged(e.PropertyName);
            // The comparison ignores case; a new backup path also raises Backupfiles so the list
            // is read again.
            if (e.PropertyName.ToLower().Equals(nameof(BackupPath).ToLower()))
            {
                OnPropertyChanged(nameof(Backupfiles));
            }
        }

        /// <summary>
        ///  <remarks> connected to DatabaseInfo.PropertyChanged Event </remarks>
        /// </summary>
        /// <param name="o"></param>
        /// <param name="name"></param>
        private void DatabaseInfo_Changed(DatabaseInfo o, string name)
        {
            // Only a new file or password changes size, protection text and the DatabaseInfo
            // binding, so other names are ignored.
            if (name == nameof(DatabaseInfo.File) || name == nameof(DatabaseInfo.Password))
            {
                OnPropertyChanged(nameof(DatabaseSize));
                OnPropertyChanged(nameof(ProtectedMessage));
                OnPropertyChanged(nameof(IsProtected));
                OnPropertyChanged(nameof(DatabaseInfo));

            }
        }

        #endregion private

        #endregion events

        #region functions

        #region private

        /// <summary>
        ///  <remarks> this functions creates all commands for this settings object </remarks>
        /// </summary>
        private void CreateCommands()
        {
            // Both tables are emptied first so they hold only the entries added below, even when
            // this runs more than once.
            Commands.Clear();
            AttachedCommands.Clear();

            // Backupsettings
            Commands.Add("BtnCreateNewDatabase", new Command("BtnCreateNewDatabase", lng.GetValue("Database", "BtnCreateNewDatabase", "Anlegen"), new RelayCommand(CommandFired)));
            Commands.Add("BtnOpenDatabase", new Command("BtnOpenDatabase", lng.GetValue("Database", "BtnOpenDatabase", "Öffnen"), new RelayCommand(CommandFired)));
            Commands.Add("BtnConvertDatabase", new Command("BtnConvertDatabase", lng.GetValue("Database", "BtnConvertDatabase", "Konvertieren"), new RelayCommand(CommandFired)));
            // This button uses its key as its label, with no localized text.
            Commands.Add("BtnChangeBackupPath", new Command("BtnChangeBackupPath", "BtnChangeBackupPath", new RelayCommand(CommandFired)));
            // Creating a backup is allowed only once a backup path is set.
            Commands.Add("BtnCreateBackup", new Command("BtnCreateBackup", lng.GetValue("Database", "BtnCreateBackup", "Backup sofort erstellen"), new RelayCommand(CommandFired, o => !string.IsNullOrWhiteSpace(BackupPath))));
            Commands.Add("BtnResetSettings", new Command("BtnResetSettings", lng.GetValue("Database", "BtnResetSettings", "Einstellungen zurücksetzen"), new RelayCommand(CommandFired)));
            // Restore is allowed only after a file was chosen by dialog or by clicking the list.
            Commands.Add("BtnRestoreBackup", new Command("BtnRestoreBackup", lng.GetValue("Database", "BtnRestoreBackup", "Backup wiederherstellen"), new RelayCommand(CommandFired, o => !string.IsNullOrEmpty(RestoreFilePath))));
            Commands.Add("BtnOpenBackup", new Command("BtnOpenBackup", "BtnOpenBackup", new RelayCommand(CommandFired)));

            // Click handler for the backup list, enabled only while backup files exist; each
            // evaluation re-reads the list from disk.
            AttachedCommands.Add("MouseLeftButtonUp", new AttachedCommandBehavior.SimpleCommand { ExecuteDelegate = MouseLeftButtonUp, CanExecuteDelegate = (o) => Backupfiles.Count > 0 });

            // Changing the password and compressing both need an open database file.
            Commands.Add("BtnChangePW", new Command("BtnChangePW", lng.GetValue("Global", "BtnChangePW", "Ändern"), new RelayCommand(CommandFired, o => !string.IsNullOrEmpty(DatabaseInfo.File))));
            Commands.Add("BtnCompressDatabase", new Command("BtnCompressDatabase", lng.GetValue("Database", "BtnCompressDatabase", "Komprimieren"), new RelayCommand(CommandFired, o => !string.IsNullOrEmpty(DatabaseInfo.File))));
        }

        /// <summary>
        ///  <remarks> handles the commands </remarks>
        /// </summary>
        /// <param name="sender"></param>
        private void CommandFired(object sender)
        {
            // A null parameter has no key to match and is ignored.
            if (sender == null) return;

            switch (sender.ToString())
            {
                case "BtnCreateNewDatabase":
                    Resolve<DatabaseFile>().CreateDatabase();
                    break;
                case "BtnOpenDatabase":
                    Resolve<DatabaseFile>().OpenDatabase();
                    break;
                case "BtnResetSettings":
                    if (App.ShowMsgBox(lng.GetValue("Database", "ResetSettings", "Möchten Sie wirklich Ihre Einstellungen zurücksetzen?"), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        // Going through the property setters saves and announces each default: no
                        // path, no backup on close, 5 kept backups and a 3-day interval.
                        BackupPath = string.Empty;
                        BackupByClose = false;
                        BackupMaxCounter = 5;
                        Backupintervall = 3;
                        // The backup name is written empty to the XML file only;
                        // ProgramSetting.Backupname is not set here.
                        WriteValueToXml("Finanzmanager/Settings/Backup/BackupName", "Value", string.Empty);
                    }
                    break;
                case "BtnCreateBackup":
                    // The DatabaseFile is disposed by the backup task started below once the
                    // backup has run.
                    {
                        // A fresh DatabaseFile per backup, so the handlers below belong to this
                        // one run.
                        var DatabaseFile = Resolve<DatabaseFile>();
                        // The busy indicator is owned by the main window and stays open until one
                        // of the two events below closes it.
                        var BackupBusyIndicator = new BusyIndicator(Application.Current.MainWindow) { BusyIndicatorText = lng.GetValue("Application", "CreatingBackup", "Backup is being created ...") };
                        BackupBusyIndicator.Show();
                        // The event may arrive on the background thread, so window work is queued
                        // on the dispatcher; on success the indicator closes, a message shows and
                        // the list is re-read.
                        DatabaseFile.BackupCompleted += (o, e) => Application.Current.Dispatcher.BeginInvoke(new Action(() => { BackupBusyIndicator.Close(); App.ShowMsgBox(lng.GetValue("Database", "BackupCreated", "Backup erstellt")); OnPropertyChanged(nameof(Backupfiles)); }));
                        // On error only the indicator is closed.
                        DatabaseFile.BackupCreationError += (o, e) => Application.Current.Dispatcher.BeginInvoke(new Action(() => { BackupBusyIndicator.Close(); }));
                        // The backup runs off the UI thread so the indicator stays responsive.
                        Task.Factory.StartNew(() => {
                            // Waits 300 ms before the backup starts.
                            System.Threading.Thread.Sleep(300);
                            try
                            {
                                DatabaseFile.CreateBackup(true);
                            }
                            finally
                            {
                                // Runs whether CreateBackup returns or throws.
                                DatabaseFile.Dispose();
                            }
                        });
                    }
                    break;
                case "BtnChangeBackupPath":
                    // The save dialog only picks a folder and a name; nothing is written to disk
                    // here. It starts in the database folder when the backup path is empty or
                    // missing, and the name defaults to "Backup".
                    SaveFileDialog SaveFileDialog1 = new SaveFileDialog()
                    {
                        InitialDirectory = (string.IsNullOrWhiteSpace(BackupPath) || !Directory.Exists(BackupPath)) ? DatabaseInfo.Folder : BackupPath,
                        Filter = lng.GetValue("Global", "Database", "Datenbank") + " (*.db3)|*.db3",
                        FileName = (string.IsNullOrWhiteSpace(ProgramSetting.Backupname)) ? "Backup" : ProgramSetting.Backupname
                    };
                    if (SaveFileDialog1.ShowDialog() == true)
                    {
                        // SafeFileName is the name without folder. Picking D:\Sicherung\Backup.db3
                        // gives BackupName "Backup.db3" and BackupPath "D:\Sicherung\".
                        BackupName = SaveFileDialog1.SafeFileName;
                        var val = new FileInfo(SaveFileDialog1.FileName).Directory.ToString();
                        // A trailing backslash is added once; a drive root such as "D:\" already
                        // ends with one and stays as is.
                        BackupPath = (val.EndsWith("\\")) ? val : val + "\\";
                    }
                    break;
                case "BtnOpenBackup":
                    // Picks an existing backup to restore, starting at C:\ when the backup path is
                    // empty or missing.
                    var FileDialog = new OpenFileDialog
                    {
                        InitialDirectory = (string.IsNullOrWhiteSpace(BackupPath) || !Directory.Exists(BackupPath)) ? "C:\\" : BackupPath,
                        Filter = lng.GetValue("Global", "Database", "Datenbank") + " (*.db3)|*.db3 | " + lng.GetValue("Global", "Database", "Datenbank") + " (*.db3.gz)|*.gz",
                        FilterIndex = Convert.ToInt32((BackupCompress) ? 2 : 1),
                    };
                    if (FileDialog.ShowDialog() == true)
                    {
                        // Setting the path enables the restore command.
                        RestoreFilePath = FileDialog.FileName;
                    }
                    break;
                case "BtnRestoreBackup":
                    // A blank path is ignored without a message.
                    if (string.IsNullOrWhiteSpace(RestoreFilePath)) break;
                    var fileObj = new FileInfo(RestoreFilePath);
                    // A missing file only warns, and nothing is restored.
                    if (fileObj == null || !fileObj.Exists)
                    {
                        App.ShowMsgBox(lng.GetValue("Database", "BackupNotFoundError", "Backup nicht gefunden! Bitte den Pfad kontrollieren."), MessageBoxButton.OK, MessageBoxImage.Warning);
                        break;
                    }
                    
                    try
                    {
                        // This DatabaseFile is disposed when the block ends, whether or not the
                        // restore succeeds.
                        using (var DatabaseFile = Resolve<DatabaseFile>())
                        {
                            if (DatabaseFile.RestoreBackup(RestoreFilePath))
                            {
                                App.ShowMsgBox(lng.GetValue("Database", "BackupRestored", "Backup wurde erfolgreich wiederherstellt. Anwendung wird neugestartet."));
                                // After a successful restore the application restarts.
                                Common.RestartApplication();
                            }
                            else
                            {
                                App.ShowMsgBox(lng.GetValue("Database", "BackupRestoreFailed", "Backup konnte nicht wiederhergestellt werden."), MessageBoxButton.OK, MessageBoxImage.Warning);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Any exception from the restore is shown with its message appended to the
                        // localized failure text.
                        App.ShowMsgBox(lng.GetValue("Database", "BackupRestoreFailed", "Backup konnte nicht wiederhergestellt werden.") + Environment.NewLine + e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    break;
                case "BtnCompressDatabase":
                    try
                    {
                        // Compresses the current file with its current password; the size is
                        // raised again only when this succeeds, since the file size changes.
                        Resolve<Controller.Database.General.Database>().CompressDatabase(DatabaseInfo.File, DatabaseInfo.Password);
                        // Update View
                        OnPropertyChanged(nameof(DatabaseSize));
                    }
                    catch (Exception e)
                    {
                        // The error is shown to the user and also passed to the global handler.
                        App.ShowMsgBox(e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                        App.GlobalExceptionHandler(Common.CreateNewException("Class[ViewModelManageDatabaseGeneral] Function[CommandFired]", e));
                    }
                    break;
                case "BtnChangePW":
                    ChangePassword();
                    break;
            }
        }

        /// <summary>
        ///  <remarks> Click handler for changed selected item in database backup listview </remarks>
        /// </summary>
        /// <param name="sender"></param>
        private void MouseLeftButtonUp(object sender)
        {
            // Only FileInfo items from the list are used; anything else is ignored.
            if (sender == null) return;
            if (!(sender is FileInfo)) return;
            // The full path fills the restore field and so enables the restore command.
            RestoreFilePath = ((FileInfo)sender).FullName;
        }

        /// <summary>
        /// Two dialog steps: a protected database first needs its current password typed, then a
        /// new password is entered twice and applied; an empty new password removes protection, as
        /// the dialog text says. Cancel or a wrong password ends without changes.
        /// </summary>
        private void ChangePassword()
        {
            try
            {
                if (IsProtected)
                {
                    // The ParameterOverride supplies the dialog title as the "name" constructor
                    // argument.
                    using (var Window = Resolve<PasswordBox>(new ParameterOverride("name", lng.GetValue("Database", "EnterPWTitle", "Datenbankpasswort"))))
                    {
                        Window.Message = lng.GetValue("Database", "EnterPW", "Bitte geben Sie das Kennwort für die Datenbank ein.");
                        Window.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                        // One password field is enough for checking the current password.
                        Window.PasswordBox2Visible = Visibility.Collapsed;
                        Window.DisallowSpecialChars = true;
                        Window.BlockChars = "[';§\\$\\^°µ~\\|#€]";
                        Resolve<Classes.Helper.View.WindowController>().ShowDialog(Window);
                        if (Window.GetDialogResult == WindowResults.Apply)
                        {
                            // The typed text is compared directly with the stored password.
                            if (DatabaseInfo.Password != Window.Password)
                            {
                                App.ShowMsgBox(lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt."), MessageBoxButton.OK, MessageBoxImage.Warning);
                                return;
                            }
                        }
                        else
                        {
                            return;
                        }
                    }
                }
                // Reached for unprotected databases or after the current password was confirmed.
                using (var Window = Resolve<PasswordBox>(new ParameterOverride("name", lng.GetValue("Database", "EnterPWTitle", "Datenbankpasswort"))))
                {
                    Window.Message = lng.GetValue("Database", "EnterNewPW", "Geben Sie nun das neue Kennwort für die Datenbank ein." + Environment.NewLine + "Falls Sie kein Passwort einrichten wollen, so lassen Sie bitte das Eingabefeld leer.");
                    Window.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                    Window.LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:");
                    // The second field asks the user to repeat the new password.
                    Window.PasswordBox2Visible = Visibility.Visible;
                    Window.DisallowSpecialChars = true;
                    Window.ErrorMSGPasswordNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.");
                    Window.BlockChars = "[';§\\$\\^°µ~\\|#€]";
                    Resolve<Classes.Helper.View.WindowController>().ShowDialog(Window);
                    if (Window.GetDialogResult == WindowResults.Apply)
                    {
                        try
                        {
                            // The controller receives the file, the new password and the old one,
                            // in that order.
                            Resolve<Controller.Database.General.Database>().ChangeDBPassword(DatabaseInfo.File, Window.Password, DatabaseInfo.Password);
                            // DatabaseInfo and the XML key change only after the controller call
                            // returns, so a failed change leaves the old password in place.
                            DatabaseInfo.Password = Window.Password;
                            WriteValueToXml("Finanzmanager/Settings/Database", "Key", Convert.ToString(DatabaseInfo.GetEncryptedPassword()));
                        }
                        catch (Exception e)
                        {
                            App.ShowMsgBox(lng.GetValue("Database", "ChangePWError", "Beim Ändern des Datenbankpasswortes ist ein Fehler aufgetreten.") + Environment.NewLine + e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                            App.GlobalExceptionHandler(Common.CreateNewException("Class[Database] Function[ChangePassword]", e));
                        }
                        finally
                        {
                            // Raised in either outcome so the protection text matches
                            // DatabaseInfo.
                            OnPropertyChanged(nameof(ProtectedMessage));
                            OnPropertyChanged(nameof(IsProtected));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Exceptions outside the password change itself, such as dialog failures, are
                // shown and sent to the global handler.
                App.ShowMsgBox(e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(Common.CreateNewException("Class[Database] Function[ChangePassword]", e));
            }
        }

        #endregion private

        #region public

        /// <summary>
        /// Switching to this view needs no preparation.
        /// </summary>
        public override void isSwitchToView()
        {
            // when switched to view
        }

        #endregion public

        #endregion functions

        #region members

        #region public

        #endregion public

        #region private
        /// <summary>
        /// Starts empty, so the restore command is disabled until a file is chosen.
        /// </summary>
        private string _RestoreFilePath = string.Empty;

        #endregion private

        #endregion members
    }
}
