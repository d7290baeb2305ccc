/*
 * Wraps the IDatabase service for the application layer, adding password dialogs, settings writes
 * and user-facing error handling. Every collaborator is resolved from the injected Unity container
 * at call time, so IUContainer must be set before any member is used. CreateDatabase and
 * CheckPassword set up a PasswordBox view model, show it through a WindowController and hand the
 * entered password to IDatabase. CheckPassword also writes the Key or Path entry of the XML
 * settings file. The table-listing methods turn failures into a message box and a null result,
 * while the last three methods let exceptions reach the caller.
 */
using Finanzmanager.Contracts.Database;
using Finanzmanager.Contracts.Publictypes.Database;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Repositories;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using Microsoft.Practices.Unity;
using Finanzmanager.Contracts.Repository;
using System.Windows;
using Finanzmanager.Classes.Functions;

namespace Finanzmanager.Controller.Database.General
{
    public class Database
    {
        #region DI

        /// <summary>
        /// Filled by Unity property injection; the properties below throw a NullReferenceException
        /// while it is still null.
        /// </summary>
        [Dependency]
        public Microsoft.Practices.Unity.IUnityContainer IUContainer { set; get; }

        /// <summary>
        /// These resolve again on every access, so which instance comes back depends on how the
        /// type is registered in the container.
        /// </summary>
        private ILngRepository lng => IUContainer.Resolve<ILngRepository>();
        private DataAccess.DatabaseInfo DatabaseInfo => IUContainer.Resolve<DataAccess.DatabaseInfo>();
        private Repositories.ProgramSetting ProgramSetting => IUContainer.Resolve<Repositories.ProgramSetting>();

        #endregion DI

        /// <summary>
        /// Creates a new database
        /// </summary>
        /// <param name="File"></param>
        /// <param name="AskForPassword"></param>
        /// <returns></returns>
        public (bool, string) CreateDatabase(string File, bool AskForPassword = true)
        {

            // Enter Password
            var PswBox = IUContainer.Resolve<ViewModel.Window.PasswordBox>(new ParameterOverride("name", lng.GetValue("Database", "CreatePasswordTitle", "Datenbankpasswort")));
            // The dialog is fully configured before the AskForPassword check, because its Password
            // is used below even when no dialog is shown.
            PswBox.Message = lng.GetValue("Database", "CreatePasswordMessage", "Möchten Sie die Datenbank jetzt mit einem Passwort schützen?" + Environment.NewLine + "Wenn Sie kein Passwort einrichten wollen, lassen Sie bitte das Eingabefeld leer.");
            PswBox.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
            PswBox.LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:");
            PswBox.DisallowSpecialChars = true;

            // The length limit and blocked-character pattern match the ones CheckPassword sets, so
            // a password accepted here can be typed into that dialog later.
            PswBox.MaxLenght = DatabaseInfo.MaxPWLenght;
            PswBox.BlockChars = "[';§\\$\\^°µ~\\|#€]";
            PswBox.ErrorMSGPasswordChars = lng.GetValue("Global", "DatabasePWChars", "Nicht erlaubte Zeichen sind: ;§\\$\\^°µ~\\|#€'");
            PswBox.ErrorMSGPasswordNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.");

            // When AskForPassword is false, the database is created with the box's initial
            // Password value and no user input.
            if (AskForPassword)
            {
                var PW = new Classes.Helper.View.WindowController();
                PW.ShowDialog(PswBox);
            }

            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                if (db.CreateDatabase(File, PswBox.Password))
                {
                    // On success the password is returned for the caller to keep; on failure the
                    // second item is an empty string.
                    return (true, PswBox.Password);
                }
                else
                {
                    return (false, "");
                }
            }
            catch (Exception ex)
            {
                // A thrown exception gives the same (false, "") result as a refused creation, so
                // callers cannot tell the two apart.
                App.GlobalExceptionHandler(ex, true);
                return (false, "");
            }
        }

        /// <summary>
        /// Returns true when the file in DatabaseInfo.File opens with a known password. It tries
        /// DatabaseInfo.Password first and asks the user only if that fails, so both values must
        /// already be loaded.
        /// </summary>
        public bool CheckPassword()
        {
            var db = IUContainer.Resolve<IDatabase>();
            var AES = IUContainer.Resolve<Contracts.AES.IAES>();
            var DbSettings = IUContainer.Resolve<IXml>();

            if (db.hasDatabasePassword(DatabaseInfo.File))
            {

                // Check if the stored password is correct
                if (db.CheckDBPasswort(DatabaseInfo.Password, DatabaseInfo.File))
                {
                    return true;
                }

                // Enter Password
                var PswBox = IUContainer.Resolve<ViewModel.Window.PasswordBox>(new ParameterOverride("name", lng.GetValue("Database", "CreatePasswordTitle", "Datenbankpasswort")));
                PswBox.Message = lng.GetValue("Global", "TypeDatabasePW", "Bitte geben Sie das Kennwort für die Datenbank ein." + Environment.NewLine + "Falls kein Passwort eingerichtet wurde, so lassen Sie das Eingabefeld bitte leer.");
                PswBox.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                // Only one input field is shown, because an existing password is checked rather
                // than a new one defined.
                PswBox.PasswordBox2Visible = Visibility.Collapsed;
                PswBox.DisallowSpecialChars = true;
                PswBox.MaxLenght = DatabaseInfo.MaxPWLenght;
                PswBox.BlockChars = "[';§\\$\\^°µ~\\|#€]";
                PswBox.ErrorMSGPasswordChars = lng.GetValue("Global", "DatabasePWChars", "Nicht erlaubte Zeichen sind: ;§\\$\\^°µ~\\|#€'");

                IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(PswBox);

                //Check if the password correct
                if (db.CheckDBPasswort(PswBox.Password, DatabaseInfo.File))
                {
                    // A correct entry becomes the session password and is stored encrypted under
                    // Key, so the next start passes the stored-password check without a dialog.
                    DatabaseInfo.Password = PswBox.Password;
                    DbSettings.WriteValue(ProgramSetting.XmlSettingsFile, "Finanzmanager/Settings/Database", "Key", DatabaseInfo.GetEncryptedPassword());
                    return true;
                }

                App.ShowMsgBox(lng.GetValue("Global", "TypeDatabasePWError", "Das Passwort war nicht korrekt. Das Programm wird beendet."), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                // After a wrong password the stored database Path is cleared. The message says the
                // program ends, but this method itself only returns false.
                DbSettings.WriteValue(ProgramSetting.XmlSettingsFile, "Finanzmanager/Settings/Database", "Path", "");

                return false;
            }
            else //No Password needed
            {
                // An unprotected database clears both the session password and the stored Key, so
                // no old key stays behind.
                DatabaseInfo.Password = ""; //Set Password to nothing
                DbSettings.WriteValue(ProgramSetting.XmlSettingsFile, "Finanzmanager/Settings/Database", "Key", "");

                return true;
            }
        }

        /// <summary>
        /// Returns null after showing the error and reporting it to the global handler, so callers
        /// must check for null.
        /// </summary>
        public List<Table> GetSpecialTables(string ConnectionString)
        {
            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                return db.GetSpecialTables(ConnectionString);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return null;
            }
        }

        public List<Table> GetAllTables(string ConnectionString, bool SkipSystemTables = true)
        {
            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                return db.GetAllTables(ConnectionString, SkipSystemTables);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
                return null;
            }
        }

        public bool HasDatabasePassword(string Path)
        {
            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                return db.hasDatabasePassword(Path);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// The parameters come in as (Path, New, Old), but IDatabase.ChangePassword takes (Old,
        /// New, Path); keep this reordering when editing either signature.
        /// </summary>
        public bool ChangeDBPassword(string Path, string NewPassword, string OldPassword)
        {
            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                return db.ChangePassword(OldPassword, NewPassword, Path);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Exceptions from CompactDatabase reach the caller unchanged.
        /// </summary>
        public bool CompressDatabase(string Path, string Password)
        {
            try
            {
                var db = IUContainer.Resolve<IDatabase>();
                return db.CompactDatabase(Path, Password, false);
            }
            catch
            {
                throw;
            }
        }
    }
}
