/*
 * Manages the program's database file: timestamped backups into a configured folder, optionally
 * gzip-compressed, with pruning of the oldest one; restore from a .db3 or .gz file; temporary
 * copies; and creating or opening a database through file dialogs. Creating or opening writes the
 * chosen path, file name and key into the XML settings file and then restarts the application.
 * Every collaborator (settings, language texts, XML writer, database info) is resolved from the
 * injected container each time a property is read, so IUContainer must be set before any other
 * member is used. CreateBackup depends on GetAllBackupFiles returning files newest first, both for
 * pruning and for the interval check in HasToCreateBackup. Callers learn outcomes through the
 * three events as well as the return values.
 */
using DevExpress.Xpf.Printing;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using Finanzmanager.View.Window;
using Finanzmanager.ViewModel.Usercontrol.Backstage;
using Microsoft.Practices.Unity;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows;
using FMModel = Finanzmanager.Model;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// Class for managing database file
    /// </summary>
    public class DatabaseFile : IDisposable
    {

        #region [Private Fields]

        /// <summary>
        /// Base name used when the configured Backupname is blank; it also becomes the prefix of
        /// the backup search pattern through BackupFilename.
        /// </summary>
        private const string DefaultFileName = "FM-Backup";
        /// <summary>
        /// Only flipped by Dispose(bool); the class holds nothing else to release.
        /// </summary>
        private bool disposedValue;

        #endregion [Private Fields]

        #region [Public Events]

        /// <summary>
        /// Raised whenever CreateBackup returns true, including when nothing was written because
        /// BackupPath is blank or no backup was due.
        /// </summary>
        public event EventHandler BackupCompleted;

        /// <summary>
        /// Raised only after the backup's contents have been copied into the database file, before
        /// the finally block removes any decompressed temporary copy.
        /// </summary>
        public event EventHandler RestoreCompleted;

        /// <summary>
        /// Raised when the backup folder is missing or an exception occurs; CreateBackup returns
        /// false in both cases.
        /// </summary>
        public event EventHandler BackupCreationError;

        #endregion [Public Events]

        #region [Public Constructors]

        /// <summary>
        /// IUContainer is filled in afterwards by Unity property injection ([Dependency]), so the
        /// resolving properties only work on container-built instances.
        /// </summary>
        public DatabaseFile()
        {
        }

        #endregion [Public Constructors]

        #region [Public Properties]

        /// <summary>
        /// Gets or sets the iu container.
        /// </summary>
        /// <value>
        /// The iu container.
        /// </value>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }

        /// <summary>
        /// Gets the lng.
        /// </summary>
        /// <value>
        /// The lng.
        /// </value>
        private ILngRepository lng
        {
            get
            {
                // Resolved anew on every access rather than cached; whether the same instance
                // comes back depends on the container registration.
                return IUContainer.Resolve<ILngRepository>();
            }
        }

        /// <summary>
        /// Gets the program setting.
        /// </summary>
        /// <value>
        /// The program setting.
        /// </value>
        private Repositories.ProgramSetting ProgramSetting
        {
            get
            {
                // Resolved on every access, so each read sees the currently registered settings
                // object.
                return IUContainer.Resolve<Repositories.ProgramSetting>();
            }
        }

        /// <summary>
        /// Gets the name of the backup file.
        /// </summary>
        /// <value>
        /// The name of the backup file.
        /// </value>
        private string BackupFilename
        {
            get
            {
                // A blank setting falls back to DefaultFileName, so the search pattern never
                // collapses to just "_*" in that case.
                if (string.IsNullOrWhiteSpace(ProgramSetting.Backupname))
                {
                    return DefaultFileName;
                }
                // Keeps only the text before the first dot: "daily.db3" gives "daily", and
                // "my.backup.db3" gives "my".
                return ProgramSetting.Backupname.Split('.')[0];
            }
        }

        /// <summary>
        /// Gets the XML class.
        /// </summary>
        /// <value>
        /// The XML class.
        /// </value>
        private IXml XMLClass
        {
            get
            {
                return IUContainer.Resolve<IXml>();
            }
        }

        /// <summary>
        /// Gets the database info.
        /// </summary>
        /// <value>
        /// The database info.
        /// </value>
        private DatabaseInfo DatabaseInfo
        {
            get
            {
                return IUContainer.Resolve<DatabaseInfo>();
            }
        }

        /// <summary>
        /// Gets the XML file for settings.
        /// </summary>
        /// <value>
        /// The XML settingsfile.
        /// </value>
        private string XmlSettingsFile
        {
            get
            {
                return IUContainer.Resolve<ProgramSetting>().XmlSettingsFile;
            }
        }

        /// <summary>
        /// Gets the default directory.
        /// </summary>
        /// <value>
        /// The default directory.
        /// </value>
        public string DefaultDirectory
        {
            get
            {
                // The mobile version keeps databases in a "db" folder beside the program; the
                // desktop version starts in the user's Documents folder.
                string folder = App.IsMobileVersion ?
                    Path.Combine(App.ApplicationStartupPath, "db") :
                    Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                    ;

                // GetFolderPath returns an empty string when the special folder is unavailable, so
                // the startup path is used instead.
                if (string.IsNullOrWhiteSpace(folder))
                {
                    return App.ApplicationStartupPath;
                }
                return folder;
            }
        }

        #endregion [Public Properties]

        #region [Private Methods]

        /// <summary>
        /// Compress file
        /// </summary>
        /// <param name="Source"> Sourcefile</param>
        private string Compress(FileInfo Source, FileInfo Destination)
        {
            // Opens the source with FileShare.ReadWrite so the database can be read even while
            // another handle has it open for writing.
            using (FileStream sourceFile = Source.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // Prevent compressing hidden and already compressed files.
                if ((File.GetAttributes(Source.FullName) & FileAttributes.Hidden) != FileAttributes.Hidden
                    && Source.Extension != ".gz")
                {
                    // Output name is the destination path plus the source extension plus ".gz",
                    // e.g. destination "…\FM-Backup_STAMP" with source "data.db3" gives
                    // "…\FM-Backup_STAMP.db3.gz".
                    using (FileStream destinationFile = File.Create(string.Format(@"{0}{1}.gz", Destination.FullName, Source.Extension)))
                    {
                        using (GZipStream compressionStream = new GZipStream(destinationFile, CompressionMode.Compress))
                        {
                            sourceFile.CopyTo(compressionStream);
                            Console.WriteLine("Compressed {0} from {1} to {2} bytes.", Source.Name, Source.Length, destinationFile.Length);
                            // Returns the same path string that was used to create the file.
                            return string.Format(@"{0}{1}.gz", Destination.FullName, Source.Extension);

                        }
                    }
                }
            }
            // Reached only when the source is hidden or already a .gz file and nothing was
            // written; CreateBackup ignores the return value.
            return string.Empty;
        }

        /// <summary>
        /// Writes the decompressed file into Destination under the source name with its last
        /// extension removed, deleting any existing file of that name first, and returns the full
        /// path.
        /// </summary>
        private string Decompress(FileInfo Source, DirectoryInfo Destination)
        {
            using (FileStream sourceFile = Source.OpenRead())
            {
                string newDatabasefile = Source.Name;
                // Strips just the final extension: "x.db3.gz" becomes "x.db3".
                string name = newDatabasefile.Remove(newDatabasefile.Length - Source.Extension.Length);
                string path = System.IO.Path.Combine(Destination.FullName, name);

                if (File.Exists(path))
                {
                    File.Delete(path);
                }

                using (FileStream destinationFile = File.Create(path))
                {
                    using (GZipStream decompressionStream = new GZipStream(sourceFile, CompressionMode.Decompress))
                    {
                        decompressionStream.CopyTo(destinationFile);
                        Console.WriteLine("Decompressed: {0}", Destination.Name);
                        return System.IO.Path.Combine(Destination.FullName, name);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when BackupByClose is set or no backups exist. Otherwise it measures from
        /// midnight of the newest backup's creation day: a backup made yesterday at 23:00, checked
        /// today at 08:00, counts as 1.33 days, which meets an interval of 1.
        /// </summary>
        private bool HasToCreateBackup()
        {
            if (!ProgramSetting.BackupByClose)
            {
                List<FileInfo> Files = GetAllBackupFiles();
                if (Files.Count > 0)
                {
                    // First() is the newest file because GetAllBackupFiles orders by creation time
                    // descending.
                    DateTime? firstFile = Files.First()?.CreationTime;
                    return (DateTime.Now - (firstFile ?? DateTime.Now).Date).TotalDays >= ProgramSetting.Backupintervall;
                }
                return true;
            }
            return true;
        }

        #endregion [Private Methods]

        #region [Public Methods]

        /// <summary>
        /// On the mobile version only the file name is stored, behind the "#mobileDevice#\" prefix,
        /// so the directory is dropped; on the desktop the path is returned unchanged.
        /// </summary>
        public string GetXmlPath(string Path)
        {
            return App.IsMobileVersion ?
                string.Format("#mobileDevice#\\{0}", new FileInfo(Path).Name) :
                Path;
        }

        /// <summary>
        /// Saves the database information to XML.
        /// </summary>
        /// <param name="Path">The path.</param>
        /// <param name="FileName">Name of the file.</param>
        /// <param name="PasswordKey">The password key.</param>
        /// <returns></returns>
        public bool SaveDatabaseInfoToXml(string Path, string FileName, string PasswordKey)
        {
            // All three values go under the same settings node. The key is stored exactly as
            // passed in: CreateDatabase passes an encrypted password and OpenDatabase passes an
            // empty string. Always returns true, while exceptions from WriteValue propagate.
            XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Key", PasswordKey);
            XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Path", Path);
            XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Settings/Database", "Name", FileName);
            return true;
        }

        /// <summary>
        /// Verifies the database location.
        /// </summary>
        /// <param name="Path">The path.</param>
        /// <exception cref="Exception">
        /// Database path is not recommended. Maybe the path is read-only! Please choose another!
        /// </exception>
        public static void VerifyDatabaseLocation(string Path)
        {
            // Rejects paths containing the 64-bit Program Files folder or the x86 Common Program
            // Files folder (case-insensitive substring match), then probes write access. Every
            // failure lands in the outer catch and is only shown as a message box, so this method
            // never throws and callers carry on afterwards.
            try
            {
                string commonProgramFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86);
                // ProgramW6432 exists only on 64-bit Windows, hence the null check below.
                string programFiles64 = Environment.GetEnvironmentVariable("ProgramW6432");

                if (programFiles64 != null && Path.IndexOf(programFiles64, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    throw new Exception("Database path is not recommended. Maybe the path is read-only! Please choose another!");
                }

                if (commonProgramFilesX86 != null && Path.IndexOf(commonProgramFilesX86, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    throw new Exception("Database path is not recommended. Maybe the path is read-only! Please choose another!");
                }

                FileInfo fileInformation = new FileInfo(Path);
                if (fileInformation != null && fileInformation.Directory != null)
                {
                    // The probe file gets a random name in the target directory, so it is unlikely
                    // to collide with an existing file; it is deleted straight after the existence
                    // check.
                    string tmpFileName = System.IO.Path.Combine(fileInformation.Directory.FullName, System.IO.Path.GetRandomFileName());
                    try
                    {
                        File.Create(tmpFileName).Close();
                        if (!File.Exists(tmpFileName))
                        {
                            throw new Exception("Database path is not recommended. Maybe the path is read-only! Please choose another!");
                        }
                        File.Delete(tmpFileName);
                    }
                    catch (Exception)
                    {
                        // Rethrows into the outer catch, which turns the error into a message box.
                        throw;
                    }
                }
            }
            catch (Exception expection)
            {
                App.ShowMsgBox("Verify database location" + Environment.NewLine + expection.Message, MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
        }

        /// <summary>
        /// Runs only when auto-backup is enabled and no backup folder is configured. If the
        /// database file is at least one day old, it sets daily backups, keeping 10, compressed,
        /// into an "AutoBackup" folder beside the database, and creates that folder. Returns false
        /// only after an exception, which goes to the global handler.
        /// </summary>
        public bool VerifyAutoBackup()
        {
            try
            {
                if (ProgramSetting.DisableAutoBackup)
                {
                    return true;
                }
                if (string.IsNullOrWhiteSpace(ProgramSetting.BackupPath))
                {
                    FileInfo file = new FileInfo(DatabaseInfo.File);
                    if (file.Exists)
                    {
                        if (file.CreationTime <= DateTime.Now.AddDays(-1))
                        {
                            // The view model is disposed right after its backup properties are
                            // assigned; whether those assignments persist depends on that view
                            // model.
                            using (ViewModel.Usercontrol.Backstage.Database datatbase = IUContainer.Resolve<ViewModel.Usercontrol.Backstage.Database>(new ParameterOverrides { { "name", "Database" }, { "preRender", false } }))
                            {
                                datatbase.Backupintervall = 1;
                                datatbase.BackupMaxCounter = 10;
                                datatbase.BackupCompress = true;
                                // Replace removes every occurrence of the extension text, so
                                // "finance.db3" becomes "finance_auto_backup.db3", and
                                // BackupFilename later reduces that to "finance_auto_backup".
                                datatbase.BackupName = string.Format("{0}{1}", file.Name.Replace(file.Extension, ""), "_auto_backup.db3");
                                // The trailing backslash makes the stored path end in a separator.
                                datatbase.BackupPath = System.IO.Path.Combine(file.Directory.FullName, "AutoBackup\\");

                                if (!Directory.Exists(datatbase.BackupPath))
                                {
                                    Directory.CreateDirectory(datatbase.BackupPath);
                                }
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception exception)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Controller [DatabaseFile] Function [VerifyAutoBackup]", exception), true);
                return false;
            }

        }

        /// <summary>
        /// Creates the backup.
        /// </summary>
        public bool CreateBackup(bool Force)
        {
            // A blank BackupPath skips everything and still reports success. When a backup is
            // forced or due, it lists the existing backups, writes a new timestamped copy (.db3,
            // or .db3.gz when compressing), records the time in the settings file and deletes at
            // most one oldest file.
            try
            {
                if (!string.IsNullOrWhiteSpace(ProgramSetting.BackupPath))
                {
                    if (Directory.Exists(ProgramSetting.BackupPath))
                    {
                        if (Force || HasToCreateBackup())
                        {
                            // Captured before the new file exists, so the new backup is neither
                            // counted nor picked for deletion.
                            List<FileInfo> Files = GetAllBackupFiles();
                            // Gives "FM-Backup_dd-MM-yyyy_HH_mm_ss" for the default base, which
                            // matches the "FM-Backup_*" search pattern. Two backups within the
                            // same second get the same name and the later one overwrites the
                            // earlier.
                            string DefaultFile = BackupFilename + "_" + string.Format(@"{0:dd-MM-yyyy_HH_mm_ss}", DateTime.Now);

                            if (ProgramSetting.BackupCompress)
                            {
                                // Compress appends the database extension and ".gz" itself; if it
                                // skips the file, the timestamp and pruning below still run.
                                Compress(new FileInfo(DatabaseInfo.File), new FileInfo(System.IO.Path.Combine(System.IO.Path.Combine(ProgramSetting.BackupPath, DefaultFile))));
                            }
                            else
                            {
                                File.Copy(DatabaseInfo.File, System.IO.Path.Combine(System.IO.Path.Combine(ProgramSetting.BackupPath, DefaultFile + ".db3")), true);
                            }

                            //Update time in settingsfile
                            XMLClass.WriteValue(XmlSettingsFile, "Finanzmanager/Infos/Lastbackup", "Value", string.Format(@"{0:dd.MM.yyyy HH:mm:ss}", System.DateTime.Now));

                            // With BackupMaxCounter 10 and 10 old files, 10 > 9, so the oldest
                            // (the last in the newest-first list) is removed, leaving 10 including
                            // the new one. Only one file goes per call, so a larger surplus
                            // shrinks one backup at a time.
                            if (Files.Count > (ProgramSetting.BackupMaxCounter - 1))
                            {
                                //Delete old backup files
                                if (Files.Last() != null && File.Exists(Files.Last().FullName))
                                {
                                    File.Delete(Files.Last().FullName);
                                }
                            }
                        }
                    }
                    else
                    {
                        //Ordner existiert nicht
                        App.ShowMsgBox(lng.GetValue("DatabaseFile", "NoBackupFolder", "ACHTUNG: Ordner für Backup existiert nicht."), MessageBoxButton.OK, MessageBoxImage.Warning);
                        // The error event fires before returning false, so subscribers see it even
                        // though no exception occurred.
                        BackupCreationError?.Invoke(this, new EventArgs());
                        return false;
                    }
                }
            }
            catch (System.Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                // The error is both shown to the user and passed to the global handler before the
                // error event fires.
                App.GlobalExceptionHandler(Common.CreateNewException("Controller [DatabaseFile] Function [CreateBackup]", ex), true);
                BackupCreationError?.Invoke(this, new EventArgs());
                return false;
            }
            // Also reached when BackupPath is blank or no backup was due.
            BackupCompleted?.Invoke(this, new EventArgs());
            return true;
        }

        /// <summary>
        /// Copies the current database to a temporary .db3 name from TempFile and returns that
        /// path. Unlike CreateBackup, failures are reported to the global handler and then rethrown
        /// to the caller.
        /// </summary>
        public string CreateTemporaryBackup()
        {
            try
            {
                string TempFilename = TempFile.GetTempfilename("db3", true, DateTime.Now.AddDays(30), "DatabaseFile");

                if (string.IsNullOrEmpty(TempFilename))
                {
                    throw new Exception("No temporary file name was created!");
                }

                File.Copy(DatabaseInfo.File, TempFilename, true);

                if (!File.Exists(TempFilename))
                {
                    throw new Exception("Could copy database file!");
                }

                return TempFilename;
            }
            catch (Exception exception)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Controller [DatabaseFile] Function [CreateBackup]", exception), true);
                throw;
            }
        }

        /// <summary>
        /// Restore a database backup based on the given path
        /// </summary>
        /// <param name="FilePath">The path from the database file</param>
        /// <returns></returns>
        public bool RestoreBackup(string FilePath)
        {
            // Accepts .gz files (decompressed into the temp folder first) or .db3 files; any other
            // extension throws NotSupportedException. Returns false only when the source does not
            // exist, and other errors propagate. The finally block closes the source and removes
            // the decompressed temporary copy.
            FileStream file = null;
            bool DecompressFile = false;
            try
            {
                FileInfo fileInfo = new FileInfo(FilePath);

                // The FileInfo constructor never yields null; Exists is the check that matters.
                if (fileInfo == null || !fileInfo.Exists)
                {
                    return false;
                }

                // String.Equals is ordinal and case-sensitive, so ".GZ" or ".DB3" falls through to
                // NotSupportedException.
                if (fileInfo.Extension.Equals(".gz"))
                {
                    // "x.db3.gz" becomes "x.db3" in the temp folder, replacing any file already
                    // there under that name.
                    fileInfo = new FileInfo(Decompress(fileInfo, new DirectoryInfo(System.IO.Path.GetTempPath())));
                    if (!fileInfo.Exists)
                    {
                        throw new NullReferenceException(fileInfo.FullName + " not exists");
                    }
                    file = fileInfo.OpenRead();
                    DecompressFile = true;
                }
                else if (fileInfo.Extension.Equals(".db3"))
                {
                    file = fileInfo.OpenRead();
                }
                else
                {
                    throw new NotSupportedException("Extension '" + fileInfo.Extension + "' not supported");
                }

                // FileMode.Create truncates the live database file before copying; opening fails
                // if another process holds it locked.
                using (FileStream destinationFile = new FileInfo(DatabaseInfo.File).Open(FileMode.Create, FileAccess.Write))
                {
                    file.CopyTo(destinationFile);
                }

                RestoreCompleted?.Invoke(this, new EventArgs());
                return true;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (file != null)
                {
                    file.Dispose();
                    if (DecompressFile)
                    {
                        // FileStream.Name is the full path, so the decompressed temporary copy is
                        // removed even when the copy above threw.
                        File.Delete(file.Name);
                    }
                }
            }
        }

        /// <summary>
        /// Gets all backup files.
        /// </summary>
        /// <returns></returns>
        public List<FileInfo> GetAllBackupFiles()
        {
            // Returns files in the top level of BackupPath whose names start with the base name
            // plus "_", ordered newest first by creation time. Gives an empty list when the path
            // is blank or missing, or on any exception.
            try
            {
                List<FileInfo> list = new List<FileInfo>();
                if (!string.IsNullOrWhiteSpace(ProgramSetting.BackupPath) && Directory.Exists(ProgramSetting.BackupPath))
                {
                    foreach (FileInfo lFile in new DirectoryInfo(ProgramSetting.BackupPath).GetFiles(BackupFilename + "_*", SearchOption.TopDirectoryOnly).Cast<FileInfo>().OrderByDescending(lFile => lFile.CreationTime))
                    {
                        list.Add(lFile);
                    }
                }

                return list;
            }
            catch (Exception)
            {
                return new List<FileInfo>();
            }
        }

        /// <summary>
        /// Creates the database.
        /// </summary>
        /// <exception cref="Exception"></exception>
        public void CreateDatabase()
        {
            // Asks for a new .db3 location, checks it, removes an existing file there, lets the
            // Database controller create the file and choose a password, stores the path and
            // encrypted key in the settings, then restarts.
            SaveFileDialog dialog = new SaveFileDialog();

            try
            {
                dialog.InitialDirectory = DefaultDirectory;
                dialog.Filter = string.Format("{0} (*.db3)|*.db3", lng.GetValue("Global", "Database", "Datenbank"));
                dialog.FilterIndex = 1;

                if (dialog.ShowDialog() == true)
                {
                    // This check only shows a message on failure and never throws, so creation
                    // continues even for a location it rejected.
                    VerifyDatabaseLocation(dialog.FileName);

                    Controller.Database.General.Database database = IUContainer.Resolve<Controller.Database.General.Database>();
                    // A failed delete is only reported, and creation is still attempted on the
                    // existing path.
                    if (File.Exists(dialog.FileName))
                    {
                        try
                        {
                            File.Delete(dialog.FileName);
                        }
                        catch (Exception ex)
                        {
                            App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                        }
                    }

                    (bool DialogRetVal, string SelectePassword) = database.CreateDatabase(dialog.FileName, true);
                    // A false result (such as a cancelled password dialog) leaves the settings
                    // untouched.
                    if (!DialogRetVal) { return; }

                    // The password is encrypted by DatabaseInfo before it is written; the path is
                    // passed through GetXmlPath for the mobile placeholder.
                    SaveDatabaseInfoToXml(GetXmlPath(dialog.FileName), new FileInfo(dialog.FileName).Name, DatabaseInfo.GetEncryptedPassword(SelectePassword));

                    App.ShowMsgBox(string.Format(@"{0}", lng.GetValue("DatabaseFile", "RestartApplication", "Anwendung muss neugestartet werden, so dass die Änderungen übernommen werden.")));
                    // The new settings take effect only after the restart.
                    Common.RestartApplication();
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Opens the database.
        /// </summary>
        public void OpenDatabase()
        {
            // Points DatabaseInfo at the chosen file, stores it with an empty key and restarts the
            // application.
            OpenFileDialog dialog = new OpenFileDialog
            {
                InitialDirectory = DefaultDirectory,
                Filter = string.Format("{0} (*.db3)|*.db3", lng.GetValue("Global", "Database", "Datenbank")),
                FilterIndex = 1
            };

            if (dialog.ShowDialog() == true)
            {
                DatabaseInfo.File = dialog.FileName;

                Controller.Database.General.Database database = IUContainer.Resolve<Controller.Database.General.Database>();

                // Writing "" replaces any key previously stored for the old database.
                SaveDatabaseInfoToXml(GetXmlPath(DatabaseInfo.File), new FileInfo(DatabaseInfo.File).Name, "");
                App.ShowMsgBox(string.Format(@"{0}", lng.GetValue("DatabaseFile", "RestartApplication", "Anwendung muss neugestartet werden, so dass die Änderungen übernommen werden.")));
                Common.RestartApplication();
            }
        }

        /// <summary>
        /// No resources are released here; the flag only records that Dispose was called.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        /// <inheritdoc />
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion [Public Methods]
    }
}
