/*
 * Runs a user-management window: named commands for delete, edit and new, plus a row double-click
 * command, all gated on SelectedUser, which is never assigned within this class. Edit and Delete
 * first ask for the selected user's password when one is stored. Edit and Create then show an
 * EditUser dialog and, on Ok, save the user through MultiUser. After any change, the default flag
 * is kept on at most one user, ProgramInfo's current user and user list are refreshed, and
 * ContentReader.ReadAll is started on a background task that nothing waits for.
 */
using System;
using System.Threading.Tasks;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Controller;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using Finanzmanager.Classes.Helper.View;
using System.Windows;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageUser : ViewModelBase
    {

        //****************************************************************************

        #region Init

        public ManageUser(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // The command collections are filled here, so the view can find them by key as soon as
            // the view model exists.
            CreateCommands();
        }

        #endregion //init

        //****************************************************************************
        #region Properties
        //****************************************************************************

        public User SelectedUser { get; set; }

        /// <summary>
        /// True when nothing is selected or the selection is a stored user (ID above zero); a
        /// selected user with ID zero or below disables New.
        /// </summary>
        private bool CanNew
        {
            get {
                return SelectedUser == null || SelectedUser.ID > 0; 
            }
        }

        /// <summary>
        /// Requires a selected, stored user; this same condition also gates BtnEdit and the row
        /// double-click, so editing has the same precondition as deleting.
        /// </summary>
        private bool CanDelete
        {
            get
            {
                return SelectedUser != null && SelectedUser.ID > 0;
            }
        }


        #endregion //properties

        //****************************************************************************
        #region methods
        //****************************************************************************

        private void CreateCommands()
        {
            // Clearing first means a repeated call starts from empty collections instead of adding
            // the same keys a second time.
            Commands.Clear();
            AttachedCommands.Clear();

            // Commands
            Commands.Add("BtnDelete", new Command("BtnDelete",
                                                lng.GetValue("Global", "Delete", "Löschen"),
                                                new RelayCommand(o =>
                                                {
                                                    Delete();
                                                }
                                                ,
                                                o =>
                                                {
                                                    return CanDelete;
                                                }
                                                , false)));

            Commands.Add("BtnEdit", new Command("BtnEdit",
                                                lng.GetValue("Global", "Edit", "Bearbeiten"),
                                                new RelayCommand(o =>
                                                {
                                                    Edit();
                                                }
                                                 ,
                                                o =>
                                                {
                                                    // Edit reuses the delete condition rather than
                                                    // having its own property.
                                                    return CanDelete;
                                                }
                                                , false)));

            Commands.Add("BtnNew", new Command("BtnNew",
                                                lng.GetValue("Global", "BtnNew", "Anlegen"),
                                                new RelayCommand(o =>
                                                {
                                                    Create();
                                                }
                                                ,
                                                o =>
                                                {
                                                    return CanNew;
                                                }
                                                , false)));

            // RowDoubleClick
            AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand()
            {
                CanExecuteDelegate = o => { return this.CanDelete; },
                ExecuteDelegate = o => { Edit(); }
            });

        }

        #region Create

        /// <summary>
        /// Returns true only after the edit dialog closes with Ok and the changes are saved; every
        /// cancel or wrong password returns false with nothing changed.
        /// </summary>
        private bool Edit()
        {
            if (SelectedUser == null || SelectedUser.ID <= 0)
                return false;

            #region Passwortabfrage

            // The prompt is skipped when the stored password is null, empty or whitespace, so such
            // users go straight to the edit dialog.
            if (!string.IsNullOrWhiteSpace(SelectedUser.Password))
            {
                using (PasswordBox pwb = IUContainer.Resolve<PasswordBox>(new ParameterOverride("name", lng.GetValue("ManageUser","EnterUserPWTitle","Benutzerpasswort eingeben"))))
                {
                    pwb.Message = lng.GetValue("ManageUser","EnterUserPW","Bitte geben Sie das aktuelle Kennwort ein.");
                    pwb.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                    // Only one entry is needed to check the current password, so the second
                    // (confirmation) box is hidden.
                    pwb.PasswordBox2Visible = Visibility.Collapsed;                    
                    pwb.DisallowSpecialChars = true;
                    pwb.BlockChars = @"['§°\^´`]";
                    pwb.ErrorMSGPasswordChars = lng.GetValue("Global", "UserPWChars", "Nicht erlaubte Zeichen sind: \"'§°^´`\"");

                    this.IUContainer.Resolve<WindowController>().ShowDialog(pwb, null);

                    // Only Abort cancels here; any other dialog result goes on to the password
                    // comparison.
                    if (pwb.GetDialogResult == WindowResults.Abort)
                        return false;

                    // Exact, case-sensitive comparison of the typed text with the stored password.
                    if (pwb.Password != SelectedUser.Password)
                    {
                        App.ShowMsgBox(lng.GetValue("ManageUser","EnterUserPWFalse","Das eingegebene Passwort war nicht korrekt."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        return false;
                    }
                }                
            }

            #endregion //Passwortabfrage

            string Title = lng.GetValue("ManageUser", "EditUserTitleEdit", "Benutzer \"#Placeholder#\" bearbeiten");
            // The user name replaces the placeholder, e.g. name "Kasse" gives the title Benutzer
            // "Kasse" bearbeiten.
            Title = Common.ReplaceString(Title, "#Placeholder#", SelectedUser.Name);

            using (EditUser user = IUContainer.Resolve<EditUser>(new ParameterOverride("name", Title)))
            {
                // The dialog edits a copy, so SelectedUser keeps the old values; the comparison of
                // isDefault below depends on this, and a cancelled dialog leaves SelectedUser
                // unchanged.
                user.User = new User
                {
                    ID = SelectedUser.ID,
                    Name = SelectedUser.Name,
                    Password = SelectedUser.Password,
                    isDefault = SelectedUser.isDefault,
                    HideMyData = SelectedUser.HideMyData
                };

                this.IUContainer.Resolve<WindowController>().ShowDialog(user, null);

                if (user.GetDialogResult == WindowResults.Ok)
                {
                    IUContainer.Resolve<MultiUser>().Update(user.User);

                    // Default handling runs only when the flag was toggled: switched on clears it
                    // on the other users, switched off promotes another user.
                    if (SelectedUser.isDefault != user.User.isDefault)
                        DefaultUserWasChanged(user.User);

                    // Keeps the logged-in user object in step when that user was the one edited.
                    if (ProgramInfo.CurrentUser.ID == user.User.ID)
                        ProgramInfo.CurrentUser = user.User;
                    
                    // ReadAll runs on a thread-pool task; the method returns without waiting for
                    // it.
                    Task.Factory.StartNew(() => { this.IUContainer.Resolve<ContentReader>().ReadAll(); });
                    // Reloaded after DefaultUserWasChanged, which changed flags on the objects in
                    // the previous list.
                    ProgramInfo.ProgramUser = IUContainer.Resolve<MultiUser>().GetAllUser();

                    return true;
                }

                return false;
            }
        }

        private bool Create()
        {
            using (EditUser user = IUContainer.Resolve<EditUser>(new ParameterOverride("name", lng.GetValue("ManageUser", "EditUserTitleNew", "Neuen Benutzer anlegen"))))
            {
                // A fresh User keeps its default ID until CreateNewUser stores it.
                user.User = new User();
                this.IUContainer.Resolve<WindowController>().ShowDialog(user, null);

                if (user.GetDialogResult == WindowResults.Ok)
                {
                    IUContainer.Resolve<MultiUser>().CreateNewUser(user.User);

                    // DefaultUserWasChanged walks ProgramInfo.ProgramUser as loaded before the
                    // refresh below.
                    if (user.User.isDefault)
                        DefaultUserWasChanged(user.User);

                    Task.Factory.StartNew(() => { this.IUContainer.Resolve<ContentReader>().ReadAll(); });
                    ProgramInfo.ProgramUser = IUContainer.Resolve<MultiUser>().GetAllUser();

                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Order: confirmation, then password check if one is stored, then removal of the user and
        /// its data; any exception is reported to the user and to the global handler, and false is
        /// returned.
        /// </summary>
        private bool Delete()
        {
            try
            {
                #region Sicherheitsfrage

                string message = @Common.ReplaceString(lng.GetValue("ManageUser", "DeleteUserMessage", "Sind Sie sicher, dass Sie den Benutzer \"#Placeholder#\" samt seinen Einträgen aus der Datenbank löschen möchten?")
                                          ,
                                         "#Placeholder#", SelectedUser.Name);

                // Any answer other than Yes stops the deletion.
                if (App.ShowMsgBox(message, MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                    return false;

                #endregion //Sicherheitsfrage

                #region Passwortabfrage

                if (!string.IsNullOrWhiteSpace(SelectedUser.Password))
                {
                    using (PasswordBox pwb = IUContainer.Resolve<PasswordBox>(new ParameterOverride("name", lng.GetValue("ManageUser", "LoadUserPwUserTitle", "Benutzerpasswort eingeben"))))
                    {
                        pwb.Message = @Common.ReplaceString(lng.GetValue("ManageUser","LoadUserPwUserMessage", 
                                                            "Geben Sie das Passwort für den Benutzer ''#Placeholder#'' ein." + Environment.NewLine + "Achten Sie auf die Groß- und Kleinschreibung.")
                                                            ,
                                                            "#Placeholder#",SelectedUser.Name);

                        pwb.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");

                        pwb.DisallowSpecialChars = true;
                        pwb.BlockChars = @"['§°\^´`]";
                        pwb.ErrorMSGPasswordChars = lng.GetValue("Global", "UserPWChars", "Nicht erlaubte Zeichen sind: '§°^´`");
                        pwb.PasswordBox2Visible = Visibility.Collapsed;

                        this.IUContainer.Resolve<WindowController>().ShowDialog(pwb, null);

                        // Unlike Edit, both Abort and Close cancel here.
                        if (pwb.GetDialogResult == WindowResults.Abort || pwb.GetDialogResult == WindowResults.Close)
                            return false;

                        if (pwb.Password != SelectedUser.Password)
                        {
                            App.ShowMsgBox(lng.GetValue("ManageUser", "EnterUserPWFalse", "Das eingegebene Passwort war nicht korrekt."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            return false;
                        }
                    }
                }

                #endregion //Passwortabfrage

                // Also refreshes ProgramInfo.ProgramUser, resets the current user if needed and
                // moves the default flag.
                DeleteUserEntries(SelectedUser);

                // Only the content reload is needed here, since the user list was already reloaded
                // during deletion.
                Task.Factory.StartNew(() => { this.IUContainer.Resolve<ContentReader>().ReadAll(); });

                return true;

            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("ManageUser","DeleteUserError","Beim Löschen des Benutzers ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                // The original exception is wrapped with the function name before it goes to the
                // global handler.
                App.GlobalExceptionHandler(Common.CreateNewException("Functuion [DeleteUser] ", ex), true);

                return false;
            }
        }

        /// <summary>
        /// Keeps the default flag consistent. With a default user passed in, every loaded user
        /// flagged default is set to false in memory, and each whose ID differs is saved; the
        /// passed user's own state is saved by the caller. Otherwise the first listed user with a
        /// different ID is made default and saved.
        /// </summary>
        private void DefaultUserWasChanged(User DefaultUser)
        {
            if (DefaultUser.isDefault)
            {
                foreach (User item in ProgramInfo.ProgramUser)
                {
                    if (item.isDefault)
                    {
                        item.isDefault = false;
                        if (item.ID != DefaultUser.ID)
                            IUContainer.Resolve<MultiUser>().Update(item);
                    }
                }
            }
            else
            {
                //Überprüfen, ob das der letzte Benutzer war, der gelöscht wurde (oder ganz allgemein kein weiterer vorhanden ist)
                if (ProgramInfo.ProgramUser.Count == 0)
                    return;
                else
                    //setzt bei dem ersten Benutzer im Liste das Kennzeichen \"isdefault\"
                    foreach (User item in ProgramInfo.ProgramUser)
                    {
                        // Example: user 5 loses the default flag and the list holds users 5 and 7,
                        // so user 7 becomes default. When called after a deletion with a new User,
                        // its ID keeps its default value, so the first listed user with a
                        // different ID is promoted.
                        if (item.ID != DefaultUser.ID)
                        {
                            item.isDefault = true;
                            IUContainer.Resolve<MultiUser>().Update(item);
                            return;
                        }
                    }
            }
        }

        /// <summary>
        /// Removes bookings and regular bookings before the user row, each with a filter built from
        /// the ID, e.g. ID 7 gives UserID = '7'.
        /// </summary>
        private bool DeleteUserEntries(User UserToDelete)
        {
            try
            {
                //Buchungen löschen
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.Delete(string.Format("UserID = '{0}'", UserToDelete.ID));

                //dauerauftraege löschen
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Delete(string.Format("UserID = '{0}'", UserToDelete.ID));

                //benutzer löschen
                IUContainer.Resolve<MultiUser>().DeleteUser(UserToDelete);
                // Reloaded before the checks below, so Count sees the deletion and
                // DefaultUserWasChanged chooses only from the remaining users.
                ProgramInfo.ProgramUser = IUContainer.Resolve<MultiUser>().GetAllUser();

                //[currentuser] überprüfen ob das der Benutzer war, der gelöscht wurde oder der letzte
                if (ProgramInfo.ProgramUser.Count == 0 || UserToDelete.ID == ProgramInfo.CurrentUser.ID)
                {
                    // A placeholder user named "No User" with default field values stands in, and
                    // the block button is disabled.
                    ProgramInfo.CurrentUser = new User { Name = "No User" };
                    ProgramInfo.IsBlockButtonEnabled = false;
                }

                //die Methode [DefaultUserWasChanged] aufrufen, für den Fall dass der Benutzern gelöscht wurde, der als Standard markiert war
                if (UserToDelete.isDefault)
                    DefaultUserWasChanged(new User { isDefault = false });

                return true;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace; Delete's catch reports the error.
                throw;
            }
        }
        #endregion //Create

        #endregion //Methods       
    }
}
