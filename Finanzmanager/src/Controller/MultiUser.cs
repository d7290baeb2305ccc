/*
 * Gives the rest of the program its user-account operations: listing, creating, looking up,
 * updating and deleting users, plus a password prompt that logs a user in. Each data method
 * resolves a fresh Main context from the Unity container and disposes it with using, so no
 * connection is held between calls. An exception raised inside a try block is shown to the user,
 * wrapped and sent to the global handler, and the method returns an empty list, null or false.
 * IUContainer must be injected before any member is used, since every lookup goes through it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using Finanzmanager.ViewModel.Window;
using Microsoft.Practices.Unity;

namespace Finanzmanager.Controller
{
    public class MultiUser : IDisposable
    {
        /// <summary>
        /// Records that Dispose has run. Dispose(bool) releases nothing, so it only sets this flag.
        /// </summary>
        private bool disposedValue;

        /// <summary>
        /// Filled in by Unity through property injection, and null until then.
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }

        /// <summary>
        /// Resolved again on every access. Each GetValue call passes a section, a key and a German
        /// fallback text.
        /// </summary>
        private ILngRepository lng
        {
            get
            {
                return IUContainer.Resolve<ILngRepository>();
            }
        }

        /// <summary>
        /// LoadUser sets CurrentUser on the resolved instance. Other code sees the login only if
        /// the container returns the same instance each time.
        /// </summary>
        private ProgramInfo ProgramInfo
        {
            get
            {
                return IUContainer.Resolve<ProgramInfo>();
            }
        }

        /// <summary>
        /// Failure returns an empty list, so callers cannot tell an error apart from having no
        /// users.
        /// </summary>
        public List<User> GetAllUser()
        {
            try
            {
                using (Main main = this.IUContainer.Resolve<Main>())
                {
                    return main.User.GetAll();
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException(this.lng.GetValue("MultiUser", "GetAllUserError", "Beim Ermitteln der Datenbankbenutzer ist ein Fehler aufgetreten."), ex), true);

                return new List<User>();
            }
        }

        /// <summary>
        /// Returns the repository's insert result, or false after an exception.
        /// </summary>
        public bool CreateNewUser(User User)
        {
            try
            {
                using (Main main = this.IUContainer.Resolve<Main>())
                {
                    return main.User.Insert(User);
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                // The name is wrapped in doubled single quotes before it replaces #Placeholder#.
                // For the name Anna, the text reads ''Anna''.
                Exception newException = Common.CreateNewException(Common.ReplaceString(this.lng.GetValue("MultiUser", "CreateNewUser", "Beim anlegen des neuen Benutzers ''#Placeholder#'' ist ein Fehler aufgetreten."), "#Placeholder#", "''" + User.Name + "''"), ex);
                App.GlobalExceptionHandler(newException, true);
                return false;
            }
        }

        /// <summary>
        /// Passes both Name and ID to the repository, with defaults of "" and 0.
        /// </summary>
        public User GetUserInformation(string Name = "", int ID = 0)
        {
            try
            {
                User userInformation;
                using (Main main = this.IUContainer.Resolve<Main>())
                {
                    userInformation = main.User.GetUserInformation(Name, ID);
                    // Turns a null lookup into an exception, so a missing user takes the same path
                    // as an error: a message box, the handler, and a null return.
                    if (userInformation == null)
                    {
                        throw new Exception(this.lng.GetValue("MultiUser", "GetUserInformationNothingFound", "Es konnte kein Benutzer gefunden werden! [Row.Count=0]"));
                    }
                }
                return userInformation;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException(this.lng.GetValue("MultiUser", "GetUserInformation", "Fehler beim Ermitteln der Benutzerinformationen."), ex), true);

                return null;
            }
        }

        /// <summary>
        /// Shows a one-field password dialog and logs the user in only when the entered text equals
        /// User.Password. String == is ordinal, so the match is case-sensitive.
        /// </summary>
        public bool LoadUser(User User, string ShowByErrorMessage = "")
        {
            try
            {
                // The override passes the translated title in as the dialog's name constructor
                // parameter.
                var PasswordBox = IUContainer.Resolve<PasswordBox>(new ParameterOverrides { { "name", this.lng.GetValue("MultiUser", "LoadUserPwUserTitle", "Benutzerpasswort eingeben") } });
                PasswordBox.Message = Common.ReplaceString(this.lng.GetValue("MultiUser", "LoadUserPwUserMessage", "Geben Sie das Passwort für den Benutzer ''#Placeholder#'' ein." + Environment.NewLine + "Achten Sie auf die Groß- und Kleinschreibung."), "#Placeholder#", User.Name);
                PasswordBox.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                PasswordBox.DisallowSpecialChars = true;
                // This list of blocked characters goes together with ErrorMSGPasswordChars below,
                // which tells the user which characters are refused.
                PasswordBox.BlockChars = "['§°\\^´`]";
                PasswordBox.ErrorMSGPasswordChars = lng.GetValue("Global", "UserPWChars", "Nicht erlaubte Zeichen sind: '§°^´`");
                // Collapsing the second field means the dialog asks for one password, not a
                // confirmation.
                PasswordBox.PasswordBox2Visible = Visibility.Collapsed;
                IUContainer.Resolve<WindowController>().ShowDialog(PasswordBox);

                // Closing or aborting the dialog counts as a cancel and returns false without any
                // message.
                if (PasswordBox.GetDialogResult == WindowResults.Abort
                    || PasswordBox.GetDialogResult == WindowResults.Close)
                {
                    return false;
                }
                else
                {
                    if (PasswordBox.Password == User.Password)
                    {
                        // Only a matching password changes the current user.
                        ProgramInfo.CurrentUser = User;
                        return true;
                    }
                    else
                    {
                        // A non-empty ShowByErrorMessage replaces the default wrong-password text.
                        if(string.IsNullOrEmpty(ShowByErrorMessage))
                            App.ShowMsgBox(this.lng.GetValue("MultiUser", "LoadUserPwFalse", "Das eingegebene Passwort war nicht korrekt. Das Programm wird nun ohne Benutzerdaten geladen." + Environment.NewLine + "Sie können dann über den Menüpunkt ''Benutzer wechseln'' einen Benutzer auswählen."));
                        else
                            App.ShowMsgBox(ShowByErrorMessage);

                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Both the message box and the handler get the wrapped exception, with the user's
                // name, not the raw error text.
                Exception newException = Common.CreateNewException(Common.ReplaceString(this.lng.GetValue("MultiUser", "LoadUserError", "Leider ist beim Laden des Benutzers ''#Placeholder#'' ein Fehler aufgetreten."), "#Placeholder#", "''" + User.Name + "''"), ex);
                App.ShowMsgBox(newException.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(newException, true);
                return false;
            }
        }

        public bool Update(User User)
        {
            try
            {
                using (Main main = this.IUContainer.Resolve<Main>())
                {
                    return main.User.Update(User);
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                // Unlike the lookups above, the context text here is a fixed English string and is
                // not translated.
                App.GlobalExceptionHandler(Common.CreateNewException("Function [Update] Class[MultiUser]", ex), true);

                return false;
            }
        }

        public bool DeleteUser(User User)
        {
            try
            {
                using (Main main = this.IUContainer.Resolve<Main>())
                {
                    return main.User.Delete(User);
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                // The context text is fixed and not translated, as in Update.
                App.GlobalExceptionHandler(Common.CreateNewException("Function [DeleteUser] Class[MultiUser]", ex), true);

                return false;
            }
        }

        #region IDisposable Support

        /// <summary>
        /// The flag is set whether or not disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {

            }
            disposedValue = true;
        }

        public void Dispose()
        {
            Dispose(true);
            // Follows the standard dispose pattern after marking the instance disposed.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
