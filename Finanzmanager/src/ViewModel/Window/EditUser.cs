/*
 * Backs the dialog for editing a user. Ok and Cancel set GetDialogResult and close the view, and
 * Ok is refused while the user name is blank. The ChangeUserPassword attached command opens a
 * PasswordBox dialog and stores the entered password on User. GetDialogResult starts as Cancel, so
 * it stays Cancel unless the Ok branch completes.
 */
using System;
using System.Windows;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class EditUser : ViewModelBase
    {
        #region properties

        /// <summary>
        /// Blocks a second password dialog. It is false while one is open and restored in the
        /// finally block even when the dialog is aborted or throws.
        /// </summary>
        public bool CanExecuteChangePW { get; set; } = true;
        #endregion
        #region ctor
        public EditUser(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Cancel is the starting result, so a caller that reads it without either button
            // having run sees Cancel.
            GetDialogResult = WindowResults.Cancel;
            CreateCommands();
        }
        #endregion
        #region properties

        public User User { get; set; }
        public WindowResults GetDialogResult { get; private set; }
        #endregion
        #region methods
        private void CreateCommands()
        {
            Commands.Clear();
            AttachedCommands.Clear();
            Action<object> commandFired = CommandFired;
            Commands.Add("BtnCancel", new Command(CommandNames.BtnCancel, lng.GetValue("Global", "BtnCancel", "Abbruch")
                                                  , new RelayCommand(commandFired, null, false)));
            Commands.Add("BtnOk", new Command(CommandNames.BtnOk, lng.GetValue("Global", "BtnOk", "Ok")
                                              , new RelayCommand(commandFired, null, false)));

            // Only the password command has a CanExecute delegate; the Ok and Cancel relay
            // commands are created without one.
            AttachedCommands.Add("ChangeUserPassword", new AttachedCommandBehavior.SimpleCommand
            {
                CanExecuteDelegate = (o) => CanExecuteChangePW,
                ExecuteDelegate = ChangeUserPassword
            });
        }

        /// <summary>
        /// The password dialog is configured and shown modally. Abort leaves User.Password
        /// untouched; any other result copies the entered password, which per the prompt may be
        /// empty to mean no password.
        /// </summary>
        private void ChangeUserPassword(object o)
        {
            try
            {
                CanExecuteChangePW = false;

                using (PasswordBox pwBox = IUContainer.Resolve<PasswordBox>(new ParameterOverride("name",
                                                                                                   lng.GetValue("EditUser",
                                                                                                                "EnterUserPWTitle",
                                                                                                                "Benutzerpasswort eingeben"))))
                {
                    //message
                    pwBox.Message = lng.GetValue("EditUser",
                                                 "EnterUserPWNew",
                                                 "Geben Sie nun das neue Passwort ein." + Environment.NewLine +
                                                 "Wenn Sie kein Passwort einrichten wollen, lassen Sie das Eingabefeld leer.");

                    //Content for password
                    pwBox.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");

                    //Content for Repeat Input
                    pwBox.LblPWReplyContent = lng.GetValue("Global",
                                                           "LblPWReplyContent",
                                                           "Passwort wiederholen:");

                    //disallow special chars
                    pwBox.DisallowSpecialChars = true;

                    //maximum pw length
                    pwBox.MaxLenght = DatabaseInfo.MaxPWLenght;

                    //disable chars
                    pwBox.BlockChars = @"['§°\^´`]";

                    //error if Password contains blocked chars
                    pwBox.ErrorMSGPasswordChars = lng.GetValue("Global", "UserPWChars", @"Nicht erlaubte Zeichen sind: ""'§°^´`""");

                    //error if Password and repeated Password doesn't match
                    pwBox.ErrorMSGPasswordNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.");

                    IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(pwBox);

                    //if aborted, don't change the password, cancel the command execution
                    if (pwBox.GetDialogResult == WindowResults.Abort)
                    {
                        // The return inside the using still disposes the dialog and runs the
                        // finally block that re-enables the command.
                        return;
                    }
                    //else change the password
                    User.Password = pwBox.Password;
                }
            }
            catch (Exception)
            {
                //exception caused if window loading was interrupted.
                //Nothing will be done
            }
            finally
            {
                CanExecuteChangePW = true;
            }
        }

        /// <summary>
        /// The command name arrives as the parameter, and a null parameter does nothing.
        /// </summary>
        private void CommandFired(object o)
        {
            if (o == null)
            {
                return;
            }

            switch (o.ToString())
            {
                case CommandNames.BtnCancel:
                    GetDialogResult = WindowResults.Cancel;
                    CloseView = true;
                    break;

                case CommandNames.BtnOk:
                    // A null, empty or whitespace user name shows a warning and breaks out with
                    // the dialog open and the result unchanged.
                    if (string.IsNullOrWhiteSpace(User.Name))
                    {
                        App.ShowMsgBox(lng.GetValue("EditUser",
                                                    "NoUserName",
                                                    "Benutzername wurde nicht eingetragen!"), System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        break;
                    }
                    GetDialogResult = WindowResults.Ok;
                    CloseView = true;
                    break;
            }
        }
        #endregion
    }
}
