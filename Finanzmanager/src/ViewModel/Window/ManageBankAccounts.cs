/*
 * A view model for a window where the current user creates, edits, deletes and reverts bank
 * accounts. Each button passes its name to CommandFired, which sends it to Save, Delete or a
 * reload. Each command's enabled state is worked out from SelectedBankAccount. Save and Delete
 * write through the Main data-access object from the Unity container and adjust the IsDefault
 * flags of other accounts in ProgramInfo.BankAccounts. Their finally blocks start a background
 * ContentReader.ReadAll whatever the outcome. Texts come from lng.GetValue, with German fallback
 * strings.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using BankAccount = Finanzmanager.Model.BankAccount;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageBankAccounts : ViewModelBase
    {
        /// <summary>
        /// Commands are built once, when the view model is constructed.
        /// </summary>
        public ManageBankAccounts(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            CreateCommands();
        }


        /// <summary>
        /// Dispatches on the parameter's string form. A null parameter or an unrecognised name does
        /// nothing. "BtnClose" is handled here although CreateCommands does not register it.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnClose":
                    CloseView = true;
                    break;
                case "BtnNew":
                    // The new account gets the current user and a start date of 1 January 2000. No
                    // ID is assigned here, so Save takes its insert path as long as ID is not
                    // greater than zero.
                    SelectedBankAccount = new BankAccount { User = ProgramInfo.CurrentUser, StartDate = new DateTime(2000, 1, 1) };
                    break;
                case "BtnSave":
                    Save(SelectedBankAccount);
                    break;
                case "BtnDelete":
                    // Delete also returns true when the user answers No to the confirmation, so
                    // the selection is cleared in that case as well.
                    if (Delete(SelectedBankAccount))
                    {
                        SelectedBankAccount = null;
                    }
                    break;
                case "BtnAbort":
                    // For a saved account (ID > 0), this reloads it from storage by user ID and
                    // account ID, discarding unsaved edits. An unsaved draft is simply dropped.
                    if (SelectedBankAccount != null && SelectedBankAccount.ID > 0)
                    {
                        SelectedBankAccount = this.IUContainer.Resolve<Main>().BankAccount.GetBankAccount(ProgramInfo.CurrentUser.ID, SelectedBankAccount.ID);
                    }
                    else
                    {
                        SelectedBankAccount = null;
                    }
                    break;
            }
        }

        /// <summary>
        /// Asks for confirmation, with the account name put in place of "#Placeholder#", then
        /// deletes. It returns false for null or when anything throws, after showing the message
        /// and passing a wrapped exception to the global handler.
        /// </summary>
        private bool Delete(BankAccount BankAccount)
        {
            if (BankAccount == null)
            {
                return false;
            }

            try
            {
                if (App.ShowMsgBox(Common.ReplaceString(this.lng.GetValue("ManageBankAccounts", "DeleteItem", "Möchten Sie das Konto \"#Placeholder#\" wirklich löschen?"),
                                                        "#Placeholder#",
                                                        BankAccount.Name),
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question)
                    == MessageBoxResult.Yes)
                {
                    // A false result is turned into an exception so it takes the same catch path
                    // as a thrown failure.
                    if (this.IUContainer.Resolve<Main>().BankAccount.Delete(BankAccount) == false)
                    {
                        throw new Exception("Löschen gab nicht True zurück.");
                    }

                    // When the default account is deleted, the first other account in
                    // ProgramInfo.BankAccounts becomes default and is saved. The loop stops after
                    // one. The ID check skips the deleted account, which may still be in that list
                    // until ReadAll refreshes it.
                    if (BankAccount.IsDefault)
                        foreach (BankAccount lBankAccount in ProgramInfo.BankAccounts)
                        {
                            if (lBankAccount.ID != BankAccount.ID)
                            {
                                lBankAccount.IsDefault = true;

                                Update(lBankAccount);

                                break;
                            }
                        }
                }

                return true;
            }
            catch (Exception exception)
            {
                App.ShowMsgBox(exception.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException("Function[Delete] Class[ManageBankAccounts]", exception), true);

                return false;
            }
            finally
            {
                // Started on success, failure and a declined prompt alike. The task is not
                // awaited, so the refresh may finish after the method has returned.
                Task.Factory.StartNew(() => { this.IUContainer.Resolve<ContentReader>().ReadAll(); });
            }
        }

        /// <summary>
        /// Normalises the account, then updates it (ID &gt; 0) or inserts it. It returns false for
        /// null or on any exception, which goes to the global handler together with a localised
        /// error message.
        /// </summary>
        private bool Save(BankAccount BankAccount)
        {
            if (BankAccount == null)
            {
                return false;
            }

            try
            {

                // A non-numeric start balance becomes zero. Otherwise it goes through
                // FormatCurrency with the "{0:f2}" format and is parsed back, limiting it to two
                // decimal places.
                BankAccount.StartBalance = Finanzmanager.Utilities.Common.IsNumeric(BankAccount.StartBalance)
                                               ? decimal.Parse(Finanzmanager.Utilities.Common.FormatCurrency(BankAccount.StartBalance, String.Empty, "{0:f2}"))
                                               : decimal.Zero;

                // An inactive account is never kept as default.
                if (!BankAccount.IsActive)
                {
                    BankAccount.IsDefault = false;
                }

                if (BankAccount.ID > 0)
                {
                    if (!Update(BankAccount))
                    {
                        throw new Exception("Speichern lieferte nicht True!");
                    }
                }
                else
                {
                    // The default prompt appears only when accounts already exist and none of them
                    // is default. With an empty list, the first account is not offered as default.
                    if (ProgramInfo.BankAccounts.Count > 0 && ProgramInfo.BankAccounts.FindAll(lBankAccount => lBankAccount.IsDefault).Count() == 0)
                    {
                        if (App.ShowMsgBox(this.lng.GetValue("ManageBankAccounts", "SetAsDefault", "Soll dieses Konto standardmäßig ausgewählt sein?"),
                                           MessageBoxButton.YesNo,
                                           MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            BankAccount.IsDefault = true;
                        }
                    }

                    int newID = 0;

                    // Insert returns the new key through the out parameter. Writing it back is
                    // needed because the booking reassignment and the default loop below compare
                    // against this ID.
                    if (!this.IUContainer.Resolve<Main>().BankAccount.Insert(BankAccount, out newID))
                    {
                        throw new Exception("Speichern lieferte nicht True!");
                    }

                    BankAccount.ID = newID;

                    // Optionally moves bookings without an account to the new account. A false
                    // result from that step is thrown into the common error path.
                    if (App.ShowMsgBox(this.lng.GetValue("ManageBankAccounts",
                                                         "AssignBookingsToNew",
                                                         "Sollen alle Buchungen die noch keinem Konto zugeteilt worden, diesem Konto zugeordnet werden?"),
                                       MessageBoxButton.YesNo,
                                       MessageBoxImage.Question)
                        == MessageBoxResult.Yes)
                    {
                        if (!AssignBookingsWithoutRelation(BankAccount.ID))
                        {
                            throw new Exception("[AssignBookingsToNew] lieferte nicht True!");
                        }
                    }
                }

                // Saving a default account clears IsDefault on every other account of the current
                // user and saves each one. Accounts with a null User are skipped. An exception
                // from Update ends the loop and lands in the catch.
                if (BankAccount.IsDefault)
                {
                    ProgramInfo.BankAccounts.ForEach(lBankAccount =>
                                                         {
                                                             if (lBankAccount.ID != BankAccount.ID && lBankAccount.User != null &&
                                                                 lBankAccount.User.ID == ProgramInfo.CurrentUser.ID)
                                                             {
                                                                 lBankAccount.IsDefault = false;
                                                                 Update(lBankAccount);
                                                             }
                                                         });
                }

                return true;
            }
            catch (Exception exception)
            {
                App.GlobalExceptionHandler(exception);
                App.ShowMsgBox(this.lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."),
                               MessageBoxButton.OK,
                               MessageBoxImage.Exclamation);

                return false;
            }
            finally
            {
                Task.Factory.StartNew(() => { this.IUContainer.Resolve<ContentReader>().ReadAll(); });
            }
        }

        /// <summary>
        /// Saves one account through a Main instance that is disposed right after the call.
        /// Exceptions are rethrown unchanged, so callers handle them in their own catch blocks.
        /// </summary>
        private bool Update(BankAccount BankAccount)
        {
            try
            {
                using (Main MInstance = this.IUContainer.Resolve<Main>())
                {
                    return MInstance.BankAccount.Update(BankAccount);
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Sets BankAccountID to the given ID wherever it is '0' for the current user, in three
        /// tables in order: bookings, booking templates, regular bookings. It stops at the first
        /// false result, shows a message naming that table and returns false. Tables already
        /// updated are not reverted here.
        /// </summary>
        private bool AssignBookingsWithoutRelation(int BankAccountID)
        {
            try
            {
                using (Main MInstance = this.IUContainer.Resolve<Main>())
                {
                    string ErrorMsg = this.lng.GetValue("ManageBankAccounts", "SaveError", "Leider ist beim Aktualisieren der Tabelle \"#Placeholder#\" ein Fehler aufgetreten.");
                    const string ColumnName = "BankAccountID";
                    string _Where = string.Format("BankAccountID='0' And UserID='{0}'", ProgramInfo.CurrentUser.ID);

                    if (MInstance.Booking.UpdateColumn(ColumnName, BankAccountID, _Where) == false)
                    {
                        App.ShowMsgBox(Common.ReplaceString(ErrorMsg, "#Placeholder#", DatabaseInfo.TN_Bookings),
                                       MessageBoxButton.OK,
                                       MessageBoxImage.Exclamation);
                        return false;
                    }

                    if (MInstance.BookingTemplate.UpdateColumn(ColumnName, BankAccountID, _Where) == false)
                    {
                        App.ShowMsgBox(Common.ReplaceString(ErrorMsg, "#Placeholder#", DatabaseInfo.TN_BookingTemplates),
                                       MessageBoxButton.OK,
                                       MessageBoxImage.Exclamation);
                        return false;
                    }

                    if (MInstance.RegularBooking.UpdateColumn(ColumnName, BankAccountID, _Where) == false)
                    {
                        App.ShowMsgBox(Common.ReplaceString(ErrorMsg, "#Placeholder#", DatabaseInfo.TN_RegularBookings),
                                       MessageBoxButton.OK,
                                       MessageBoxImage.Exclamation);
                        return false;
                    }

                    return true;
                }
            }
            catch
            {
                throw;
            }
        }

        #region Properties

        /// <summary>
        /// Backing field for SelectedBankAccount. It holds the instance built in the setter, not
        /// the one the caller passed in.
        /// </summary>
        private BankAccount _SelectedBankAccount;

        public BankAccount SelectedBankAccount
        {
            get { return _SelectedBankAccount; }
            set
            {
                // A non-null value is wrapped in a new BankAccount built from it, so edits apply
                // to that new instance rather than to the caller's object. Null stays null. The
                // change notification refreshes bindings.
                _SelectedBankAccount = value != null ? new BankAccount(value) : value;
                OnPropertyChanged("SelectedBankAccount");
            }
        }

        /// <summary>
        /// Save needs a selection with a non-blank name and pending changes (IsChanged).
        /// </summary>
        private bool CanSave => SelectedBankAccount != null && !String.IsNullOrWhiteSpace(SelectedBankAccount.Name) && SelectedBankAccount.IsChanged;

        /// <summary>
        /// New is allowed when nothing is selected or the selection is already saved. An unsaved
        /// draft therefore cannot be replaced through New.
        /// </summary>
        private bool CanNew => SelectedBankAccount == null || SelectedBankAccount.ID > 0;

        /// <summary>
        /// Abort is offered only when the selection has pending changes.
        /// </summary>
        private bool CanAbort => SelectedBankAccount != null && SelectedBankAccount.IsChanged;

        /// <summary>
        /// Delete is offered only for accounts that already have a stored ID.
        /// </summary>
        private bool CanDelete => SelectedBankAccount != null && SelectedBankAccount.ID > 0;

        #endregion

        #region Methods

        /// <summary>
        /// Clears the inherited collection, then registers four commands. Each one pairs a key, a
        /// localised caption and a RelayCommand that routes to CommandFired, guarded by its Can…
        /// property.
        /// </summary>
        private void CreateCommands()
        {
            Commands.Clear();
            Commands.Add("BtnNew", new Command("BtnNew", lng.GetValue("Global", "New", "Neu"), new RelayCommand(CommandFired, o => CanNew, false)));
            Commands.Add("BtnSave", new Command("BtnSave", lng.GetValue("Global", "BtnSave", "Speichern"), new RelayCommand(CommandFired, o => CanSave, false)));
            Commands.Add("BtnDelete", new Command("BtnDelete", lng.GetValue("Global", "Delete", "Löschen"), new RelayCommand(CommandFired, o => CanDelete, false)));
            Commands.Add("BtnAbort", new Command("BtnAbort", lng.GetValue("Global", "BtnAbort", "Abbrechen"), new RelayCommand(CommandFired, o => CanAbort, false)));
        }

        #endregion

    }

}
