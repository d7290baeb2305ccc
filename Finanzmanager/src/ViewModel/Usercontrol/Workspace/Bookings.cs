/*
 * Shows the bookings of the selected month, or the results of a keyword search, as grid rows and
 * runs the commands that create, edit, copy, delete, highlight or reassign bookings. ShowBookings
 * is the central refresh. The search box, repository updates, setting changes and view switches
 * all call it. It feeds UpdateShownBookings, which merges rows into ShownBookings in place,
 * computes running balances, restores the selection, recalculates the summary and reapplies
 * highlights. Writes go through the data access layer and usually end by starting
 * ContentReader.ReadAll. ProgramInfo.RepositoryUpdated is handled by calling ShowBookings again on
 * the UI thread.
 */
using Finanzmanager.CustomTypes;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    using Controller;
    using Finanzmanager.Classes.Functions;
    using Finanzmanager.Classes.Helper.View;
    using Finanzmanager.DataAccess;
    using Finanzmanager.Enums;
    using Finanzmanager.Model;
    using Finanzmanager.Model.Base;
    using Finanzmanager.Utilities.CustomTypes;
    using Microsoft.Practices.Unity;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Linq;
    using System.Reflection;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;
    using EventArgs = System.EventArgs;
    using BankAccount = Finanzmanager.Model.BankAccount;
    using RegularBooking = Finanzmanager.Controller.RegularBooking;
    using GridSummaryItem = Finanzmanager.ViewModel.Control.GridSummaryItem;

    /// <summary>
    /// Subscribes to ProgramInfo and ProgramSetting events in the constructor and removes those
    /// subscriptions in Dispose, so an instance must be disposed to stop reacting to global state.
    /// </summary>
    public class Bookings : WorkspaceBase
    {
        /// <summary>
        /// Non-null while a search is being prepared or run; SearchController_SearchCompleted
        /// resets it to null, so the next search builds fresh options from the visible columns.
        /// </summary>
        private SearchOptions _SearchOptions;
        /// <summary>
        /// Search instance of the most recent run; a new one is resolved on each ShowBookings in
        /// search mode, and its IsBusy flag guards against starting a second search.
        /// </summary>
        private Search _SearchController;
        private GridSummaryItem _GridSummaryItem;
        private ObservableCollection<ViewModel.Control.BookingDataRow> _ShownBookings;
        /// <summary>
        /// Last bank account seen, compared against ProgramInfo.SelectedBankAccount so that a
        /// change notification with the same account does not trigger a refresh.
        /// </summary>
        private BankAccount _lastBackAccount;
        /// <summary>
        /// Holds null rather than an empty string once cleared, because the setter turns empty
        /// input into null.
        /// </summary>
        private String _SearchText = String.Empty;
        /// <summary>
        /// Starts as an empty collection, so CanEdit, CanDelete and the command predicates can read
        /// Count before any row is selected.
        /// </summary>
        private ObservableCollection<ViewModel.Control.BookingDataRow> _SelectedBookings = new ObservableCollection<ViewModel.Control.BookingDataRow>();
        /// <summary>
        ///     List containing all highlighted bookings. 
        /// </summary>
        private List<Int32> HighlightedBookings { get; set; } = new List<Int32>();
        /// <summary>
        ///     event handler, triggers after Search Completed
        /// </summary>
        public event EventHandler SearchCompleted;
        #region Constructor

        /// <summary>
        /// Assigning ShownBookings through its setter, not the field, is what attaches the
        /// CollectionChanged handler to the first collection.
        /// </summary>
        public Bookings(String name, Boolean preRender, Microsoft.Practices.Unity.IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            ShownBookings = new ObservableCollection<ViewModel.Control.BookingDataRow>();
            // Commands must exist before the view binds; CreateCommands clears and refills both
            // command collections.
            CreateCommands();

            ProgramInfo.PropertyChanged += ProgramInfo_PropertyChanged;
            ProgramSetting.PropertyChanged += ProgramSettings_PropertyChanged;

            // Seeds the comparison used in ProgramInfo_PropertyChanged, so the first notification
            // for the already selected account does not redraw the grid.
            _lastBackAccount = ProgramInfo.SelectedBankAccount;

            // Repository updates can arrive from background threads; RepositoryWasUpdated marshals
            // them to the UI dispatcher.
            ProgramInfo.RepositoryUpdated += RepositoryWasUpdated;
        }

        #endregion

        #region Properties

        /// <summary>
        ///     Bool property CanEdit
        /// </summary>
        private Boolean CanEdit
        {
            // Editing and copying need exactly one selected row, and no ContentReader run may be
            // in progress, because a running reader is about to rebuild the rows. For example, two
            // selected rows give false even when the reader is idle.
            get
            {
                // Only if one booking is selected
                if (SelectedBookings == null || SelectedBookings.Count != 1)
                {
                    return false;
                }

                // Only in case of no reader is busy currently
                if (IUContainer.Resolve<ContentReader>().IsBusy)
                {
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        ///     Bool property CanDelete
        /// </summary>
        private Boolean CanDelete
        {
            // Same reader check as CanEdit, but any number of selected rows above zero is
            // accepted, since DeleteBooking handles multiple rows.
            get
            {
                // only at least one booking is selected
                if (SelectedBookings == null || SelectedBookings.Count <= 0)
                {
                    return false;
                }

                // Only in case of no reader is busy currently
                if (IUContainer.Resolve<ContentReader>().IsBusy)
                {
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        ///     Bool property IsSearching
        /// </summary>
        private Boolean IsInSearch => SearchOptions != null | !String.IsNullOrEmpty(SearchText);

        /// <summary>
        ///     Observable collection property SelectedBookings
        /// </summary>
        public ObservableCollection<ViewModel.Control.BookingDataRow> SelectedBookings
        {
            get { return _SelectedBookings; }
            // Replacing the collection rather than clearing it notifies bindings of a new
            // instance; isSwitchToView relies on this to reset the selection.
            set
            {
                _SelectedBookings = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Observable collection property ShownBookings
        /// </summary>
        public ObservableCollection<ViewModel.Control.BookingDataRow> ShownBookings
        {
            get { return _ShownBookings; }
            set
            {
                // The handler is detached from the old collection before the swap. Otherwise a
                // replaced collection would keep raising ShownBookings notifications for a list no
                // longer shown.
                if (ShownBookings != null)
                {
                    ShownBookings.CollectionChanged -= ShownBookings_Changed;
                }
                _ShownBookings = value;
                OnPropertyChanged();
                // A null assignment leaves no collection subscribed; later code that uses
                // ShownBookings expects it to be non-null.
                if (ShownBookings != null)
                {
                    ShownBookings.CollectionChanged += ShownBookings_Changed;
                }
            }
        }

        /// <summary>
        ///     Gets or sets the Grid-Summary which will be shown.
        /// </summary>
        public GridSummaryItem GridSummaryItem
        {
            get { return _GridSummaryItem; }
            set
            {
                _GridSummaryItem = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        ///     Search options property, which will be used when searching (IsInSearch TRUE)
        /// </summary>
        public SearchOptions SearchOptions { get { return _SearchOptions; } set { _SearchOptions = value; OnPropertyChanged(); } }

        /// <summary>
        ///     Search property SearchText, which is used within the filterbox.
        /// </summary>
        public String SearchText
        {
            get { return _SearchText; }
            set
            {
                // Normalising empty input to null makes IsInSearch false once the filter box is
                // cleared, so ShowBookings falls back to the month view.
                if (String.IsNullOrEmpty(value))
                {
                    value = null;
                }
                _SearchText = value;
                OnPropertyChanged();
                // While a search controller reports busy, the refresh is skipped. ShowBookings
                // itself assigns SearchText after starting a search, and this check keeps that
                // assignment from starting another search.
                if (_SearchController == null || !_SearchController.IsBusy)
                {
                    ShowBookings();
                }
            }
        }

        /// <summary>
        ///     List containing all users excluding current user <see cref="User"/> to be used within context menu.
        /// </summary>
        public List<User> ChangeUserMappingsUser => ProgramInfo.ProgramUser.FindAll(lUser => !lUser.ID.Equals(ProgramInfo.CurrentUser.ID)).ToList();

        #endregion

        #region Methods

        #region Inherited Methods

        /// <summary>
        ///     Creates all commands needed for this class.
        /// </summary>
        private void CreateCommands()
        {
            // Both collections are emptied first, so calling this method again rebuilds the
            // command set from scratch under the same keys.
            Commands.Clear();
            AttachedCommands.Clear();
            // Double-click attached command
                AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand
                                                       {
                                                           ExecuteDelegate = GrdCrtlBooking_RowDoubleClick,
                                                           CanExecuteDelegate = o => ShownBookings != null && ShownBookings.Count > 0
                                                       });

            // ribbon Start
            // New booking
                Commands.Add("RibbonBtnNewBooking", new Command(this,
                                                              Convert.ToString(lng.GetValue("Global", "New", "Neu")),
                                                              new RelayCommand(o => NewBooking())));
            // Edit booking
                Commands.Add("RibbonBtnEditBooking", new Command(this,
                                                               Convert.ToString(lng.GetValue("Global", "Edit", "Bearbeiten")),
                                                               new RelayCommand(o => EditBooking(), o => CanEdit)));
            // Copy booking
                Commands.Add("RibbonBtnCopyBooking", new Command(this,
                                                               Convert.ToString(lng.GetValue("Global", "Copy", "Kopieren")),
                                                               new RelayCommand(o => CopyBooking(), o => CanEdit)));
            // Delete booking
                Commands.Add("RibbonBtnDeleteBooking", new Command(this,
                                                                 Convert.ToString(lng.GetValue("Global", "Delete", "Löschen")),
                                                                 new RelayCommand(o => DeleteBooking(), o => CanDelete)));
            // open document preview for booking
                Commands.Add("RibbonBtnDocumentPreview", new Command(this,
                                                                   Convert.ToString(lng.GetValue("Bookings", "CmDocumentPreview", "Dokuemnt öffnen")),
                                                                   new RelayCommand(DocumentPreview)));

            // contextmenu start

                Commands.Add("ChangeUserMapping", new Command(string.Empty,
                                                            string.Empty,
                                                            new RelayCommand(ChangeUserMapping,
                                                                             o => SelectedBookings != null && SelectedBookings.Count > 0)));
                // Highlight and remove-highlight both route to CommandFired, which tells them
                // apart by the string form of the command parameter, not by the command key.
                Commands.Add("HighlightBooking", new Command("HighlightBooking",
                                                           string.Empty,
                                                           new RelayCommand(CommandFired,
                                                                            o => SelectedBookings != null && SelectedBookings.Count > 0)));
                Commands.Add("RemoveBookingHighlight", new Command("RemoveBookingHighlight",
                                                                 string.Empty,
                                                                 new RelayCommand(CommandFired,
                                                                                  o => SelectedBookings != null && SelectedBookings.Count > 0)));
            // contextmenu end
        }

        /// <summary>
        ///     Method gets fired when any command within this class is triggered from non UI.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            // A null parameter, or any string other than the two highlight names, leaves the
            // highlight state unchanged.
            if (Parameter == null)
            {
                return;
            }
            
            switch (Parameter.ToString())
            {
                case "HighlightBooking":
                    // A snapshot of the selection is passed, so changes to SelectedBookings during
                    // processing do not affect the loop.
                    VerifyHighlightState(true, SelectedBookings.ToList());
                    break;
                case "RemoveBookingHighlight":
                    VerifyHighlightState(false, SelectedBookings.ToList());
                    break;
            }
        }

        #endregion

        #region Private Methoden
       /// <summary>
        ///     Mouse-doubleclick on any grid-row in Gridcontrol of Bookings
        /// </summary>
        private void GrdCrtlBooking_RowDoubleClick(object sender)
        {
            // Re-checks CanEdit because a double-click bypasses the ribbon command's CanExecute.
            // The index-0 access is only reached when exactly one row is selected.
            if (!CanEdit || SelectedBookings[0].Booking == null)
            {
                return;
            }

            EditBooking(SelectedBookings[0].Booking, "Edit", lng.GetValue("EditBooking", "TitleEdit", "Einnahme oder Ausgabe bearbeiten"));
        }

        /// <summary>
        ///    Get specific object type of <see cref="ViewModel.Control.BookingDataRow"/>.
        /// </summary>
        /// <param name="Booking">Booking of newly created BookingDataRow</param>
        /// <param name="Bookings">List of Bookings Booking</param>
        /// <returns><see cref="ViewModel.Control.BookingDataRow"/> with the <paramref name="Booking"/> and calculated if not in search, else only Booking.</returns>
        private ViewModel.Control.BookingDataRow GetBookingDataRow(Booking Booking, List<Booking> Bookings)
        {
            // Wraps the booking in a fresh row; UpdateShownBookings either inserts it or copies
            // its values into an existing row through RefreshObject.
            ViewModel.Control.BookingDataRow DataRow = new ViewModel.Control.BookingDataRow
                                                       {
                                                           Booking = Booking
                                                       };
            // In search mode rows carry no balance, because the running sum below assumes the list
            // is one account's bookings of the selected month in date order.
            if (!IsInSearch)
            {
                // Don't calculate bank account balance in case of being in a search.
                CalculateBDRBalance(DataRow, Bookings, ProgramInfo.BankAccountBalances);
            }

            return DataRow;
        }

        /// <summary>
        ///     Calculates the bank account balance for the specific <see cref="ViewModel.Control.BookingDataRow"/>.
        /// </summary>
        /// <param name="BookingDataRow"><see cref="ViewModel.Control.BookingDataRow"/> which will be used to calculate balance</param>
        /// <param name="Bookings"><see cref="Booking"/> which will be used to calculate the balance between two datarows</param>
        /// <param name="BankAccountBalances"><see cref="BankAccountBalance"/> which will be used to search for balances of previous months.</param>
        private void CalculateBDRBalance(ViewModel.Control.BookingDataRow BookingDataRow, List<Booking> Bookings, List<BankAccountBalance> BankAccountBalances)
        {
            // Any failure is rethrown wrapped with context, so an error in one row aborts the
            // whole refresh instead of leaving a silently wrong balance.
            try
            {
                // Finds the account whose balance the row shows. A booking without an account, or
                // with a negative account ID, maps to the account with ID -2, described in the
                // comment below as all accounts. Otherwise the IDs must match.
                BankAccount BankAccount = ProgramInfo.BankAccounts.Find(lBankAccount =>
                                                                        {
                                                                            if (BookingDataRow.Booking.BankAccount == null || BookingDataRow.Booking.BankAccount.ID < 0)
                                                                            {
                                                                                // set default {ALL ACCOUNTS ID}
                                                                                if (lBankAccount.ID.Equals((-2)))
                                                                                {
                                                                                    return true;
                                                                                }
                                                                            }
                                                                            else if (lBankAccount.ID.Equals(BookingDataRow.Booking.BankAccount.ID))
                                                                            {
                                                                                return true;
                                                                            }
                                                                            return false;
                                                                        });

                // No matching account yields no balance; for the ID -2 account the user setting
                // ShowBalanceForBalanceBankAccount can also switch the calculation off.
                if (BankAccount == null)
                {
                    return;
                }
                else if (BankAccount.ID == -2 && !ProgramSetting.ShowBalanceForBalanceBankAccount)
                {
                    // no calculation for this specific view.
                    return;
                }

                // For every account except ID -1 the running sum is restricted to that account's
                // bookings. Account equality is decided by Equals, while the lookup above compares
                // IDs.
                if (BankAccount.ID != -1)
                {
                    Bookings = Bookings.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.Equals(BankAccount));
                }

                // Without per-booking balances, only the last booking of each day gets a value.
                // Example: three bookings on day 5 sit at positions 0, 1 and 2 of their group;
                // rows 0 and 1 return early, and only row 2 gets the day's closing balance.
                if (!ProgramSetting.ShowBalancePerBooking)
                {
                    foreach (var grouping in Bookings.GroupBy(lBooking => lBooking.Date.Day))
                    {
                        if (grouping.Key.Equals(BookingDataRow.Booking.Date.Day))
                        {
                            // IndexOf uses booking equality within the day group, so the position
                            // depends on the order of the filtered Bookings list.
                            if (grouping.ToList().IndexOf(BookingDataRow.Booking) < grouping.Count() - 1)
                            {
                                return;
                            }
                            break;
                        }
                    }
                }

                // Despite its name, this first holds the first day of the selected month; it moves
                // back one month only after the start-date checks below.
                DateTime PrevoiusMonth = new DateTime(Convert.ToInt32(ProgramInfo.SelectedYear), (int)ProgramInfo.SelectedMonth, 1);

                BankAccountBalance bab = null;

                // Compares the account's start date with the selected month. An earlier year, or
                // the same year with a start month up to the selected month, continues; a start
                // after the selected month gives no balance.
                if (BankAccount.StartDate.Year < PrevoiusMonth.Year)
                {
                    // do nothing calculate diff.
                }
                else if (BankAccount.StartDate.Year == PrevoiusMonth.Year)
                {
                    // bank account was created before the selected month, so we calculate the balance for this specific month.
                    if (BankAccount.StartDate.Month <= PrevoiusMonth.Month)
                    {
                        // do nothing calculate diff.
                    }
                    else
                    {
                        // the bank account was created after the selected month, so no calculatons should take place.
                        return;
                    }
                }
                else if (BankAccount.StartDate.Year > PrevoiusMonth.Year)
                {
                    // the bank account was created after the selected month, so no calculatons should take place.
                    return;
                }

                // A booking dated before the account's start date gets no balance, even when the
                // account itself already existed in the selected month.
                if (BookingDataRow.Booking.Date < BankAccount.StartDate)
                {
                    // booking was made before this accounts start date, we dont want any calculation.
                    return;
                }

                // we want to cover bookings from last month.
                PrevoiusMonth = PrevoiusMonth.AddMonths(-1);

                // Looks up the stored balance of the month before the selected one, using the same
                // account mapping as above: a missing or negative account ID uses the ID -2
                // balance. For selected month 1, AddMonths(-1) gives month 12 of the previous
                // year.
                bab = BankAccountBalances.Find(lBalance =>
                                               {
                                                   if (lBalance.Month != PrevoiusMonth.Month || lBalance.Year != PrevoiusMonth.Year)
                                                   {
                                                       return false;
                                                   }

                                                   if (BookingDataRow.Booking.BankAccount == null || BookingDataRow.Booking.BankAccount.ID < 0)
                                                   {
                                                       if (lBalance.BankAccountID.Equals((-2)))
                                                       {
                                                           return true;
                                                       }
                                                   }
                                                   else if (lBalance.BankAccountID.Equals(BookingDataRow.Booking.BankAccount.ID))
                                                   {
                                                       return true;
                                                   }
                                                   return false;
                                               });

                // Without a stored balance for the previous month, the sum starts from zero.
                if (bab == null)
                {
                    // no previous balance available, just for this month?
                    bab = new BankAccountBalance
                          {
                              Balance = decimal.Zero
                          };
                }

                // In the account's start month the opening value is the account's StartBalance
                // instead of the previous month's balance, because no earlier balance applies.
                BookingDataRow.BankAccountBalance = bab.Balance;
                if (BookingDataRow.Booking.Date.Year == BankAccount.StartDate.Year)
                {
                    if (BookingDataRow.Booking.Date.Month == BankAccount.StartDate.Month)
                    {
                        BookingDataRow.BankAccountBalance = BankAccount.StartBalance;
                    }
                }

                // Adds signed amounts in list order up to and including the row's own booking and
                // skips bookings before the start date. Example: opening 100, bookings +50 then
                // -20, row is the second booking: 100 + 50 - 20 = 130.
                foreach (Booking booking in Bookings)
                {
                    if (booking.Date < BankAccount.StartDate)
                    {
                        continue;
                    }

                    BookingDataRow.BankAccountBalance += booking.AmountWithSign;
                    if (booking.Equals(BookingDataRow.Booking))
                    {
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // The original exception is kept as the inner exception.
                throw new Exception("Error while calculating 'BookingDataRow' balance.", e);
            }
        }

        /// <summary>
        ///     Verify Highlight State of all <see cref="Model.Booking"/>s within <paramref name="BookingRows"/>.
        /// </summary>
        /// <param name="TargetState"><see cref="Booking"/>s State.</param>
        /// <param name="BookingRows">List of <see cref="ViewModel.Control.BookingDataRow"/>, which will be check against <see cref="HighlightedBookings"/> or be forced in specific state (<paramref name="TargetState"/>). </param>
        private void VerifyHighlightState(bool? TargetState, List<ViewModel.Control.BookingDataRow> BookingRows)
        {
            try
            {
                // With a target state, each given row is forced to that state and
                // HighlightedBookings is updated; the Contains checks keep booking IDs unique in
                // the list. With null, rows only take their state from the list.
                if (TargetState != null)
                {
                    // Force specific target state onto <paramref name="BookingRows"/>.
                    BookingRows.ForEach(lBookingRow =>
                                        {
                                            lBookingRow.IsHighlighted = (bool) TargetState;
                                            if ((bool) TargetState)
                                            {
                                                if (!HighlightedBookings.Contains(lBookingRow.Booking.ID))
                                                {
                                                    HighlightedBookings.Add(lBookingRow.Booking.ID);
                                                }
                                            }
                                            else
                                            {
                                                if (HighlightedBookings.Contains(lBookingRow.Booking.ID))
                                                {
                                                    HighlightedBookings.Remove(lBookingRow.Booking.ID);
                                                }
                                            }
                                        });
                }
                else
                {
                    // Verify against <see cref="HighlightedBookings"/>.
                    BookingRows.ForEach(lBookingRow =>
                                        {
                                            // Rows whose IDs are missing from HighlightedBookings
                                            // lose their highlight, which drops stale highlights
                                            // after a refresh.
                                            lBookingRow.IsHighlighted = HighlightedBookings.Contains(lBookingRow.Booking.ID);
                                        });
                }

                // Writes the whole ID list to MetaDatabase on every call. With an empty row list,
                // as isSwitchToView passes, this write is the only effect.
                IUContainer.Resolve<MetaDatabase>().UpdateHighlightedBookings(HighlightedBookings);
            }
            catch (Exception e)
            {
                // Errors are shown to the user and sent to the global handler, not rethrown, so a
                // failed highlight update does not stop the grid refresh that called it.
                App.ShowMsgBox(e.Message);
                App.GlobalExceptionHandler(Common.CreateNewException("Function [VerifyHighlightState]", e), true);
            }
        }

        /// <summary>
        ///     Open new Windows to edit existing booking <paramref name="Booking"/>.
        /// </summary>
        /// <param name="Booking">Object to be edited.</param>
        /// <param name="Job">What is my job at the moment.</param>
        /// <param name="WindowTitle">Window title.</param>
        private void EditBooking(Booking Booking, string Job, string WindowTitle)
        {
            try
            {
                // The dialog is chosen by the booking's flags. Regular previews always open the
                // series. Other regular bookings ask whether to edit the series. Non-regular
                // previews open nothing.
                WindowController UIController = IUContainer.Resolve<WindowController>();

                // && binds tighter than ||, and the question is only asked when the first
                // condition is false. So the message box appears only for regular bookings that
                // are not previews.
                if (Booking.IsRegular && Booking.IsPreview || Booking.IsRegular && App.ShowMsgBox(lng.GetValue("Bookings", "EditSeries", "Möchten Sie die Serie bearbeiten?"), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    ViewModel.Window.EditRegularBooking VM = IUContainer.Resolve<ViewModel.Window.EditRegularBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", WindowTitle));
                    // The series is loaded by the current user and RegularBookingID. UniqueID is
                    // passed on so the dialog can identify which occurrence was opened.
                    VM.Booking = IUContainer.Resolve<Main>().RegularBooking.GetSingleContent(ProgramInfo.CurrentUser.ID, Booking.RegularBookingID);
                    VM.UniqueID = Booking.UniqueID;

                    // The save handler is attached only for the "Edit" job; both callers in this
                    // class pass "Edit".
                    if (Job.Equals("Edit"))
                    {
                        VM.CloseViewWithSave += SaveRegularBooking;
                    }
                    UIController.ShowDialog(VM);
                }
                else if (!Booking.IsPreview)
                {
                    ViewModel.Window.EditBooking VM = IUContainer.Resolve<ViewModel.Window.EditBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", WindowTitle));
                    // The dialog works on a copy, so cancelling leaves the booking in the grid
                    // unchanged; SaveBooking reads the copy back from the dialog.
                    VM.Booking = new Booking(Booking);
                    VM.IsTitleEnabled = false;
                    // Occurrences generated from a series cannot have their offset booking changed
                    // here.
                    VM.IsOffsetBookingEnabled = !Booking.IsRegular;
                    if (Job.Equals("Edit"))
                    {
                        VM.CloseViewWithSave += SaveBooking;
                    }
                    UIController.ShowDialog(VM);
                }
            }
            catch (Exception e)
            {
                App.ShowMsgBox(e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(Common.CreateNewException("Function [EintragBearbeiten] Class [ViewModelRevExpenPage]", e), true);
            }
        }

        /// <summary>
        ///     Change <see cref="User"/> mapping <see cref="ImportBooking"/>.
        /// </summary>
        /// <param name="o">New user <see cref="User"/> object.</param>
        private void ChangeUserMapping(object o)
        {
            // The parameter must be the target User; anything else ends the command with no
            // effect.
            if (o == null || !(o is User))
            {
                return;
            }

            WindowController UIController = IUContainer.Resolve<WindowController>();
            ViewModel.Window.ChangeUserMapping VM = IUContainer.Resolve<ViewModel.Window.ChangeUserMapping>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("Bookings", "","Zuordnung ändern")));

            // User details are fetched again by ID; the later password check uses the Password
            // field of this fresh object.
            VM.UserToBeAssigned = IUContainer.Resolve<MultiUser>().GetUserInformation("", ((User) o).ID);

            // Each selected booking is wrapped as an ImportBooking for the reassignment dialog.
            SelectedBookings.ForEach(lDataRow =>
                {
                    VM.Bookings.Add(new ImportBooking(lDataRow.Booking));
                });

            // Selected bookings which are no offset bookings and not regular are added to this list.
            // They will be used to search their offset bookings for adding.
            List<ViewModel.Control.BookingDataRow> OtherToBeAdded = SelectedBookings.ToList().FindAll(lBooking => lBooking.Booking.OffsetBookingID <= 0 && !lBooking.Booking.IsRegular);

            // Their offset bookings will be added for change as well.
            foreach (ViewModel.Control.BookingDataRow OffsetBookingDataRow in OtherToBeAdded)
            {
                // Main bookings have OffsetBookingID at or below zero. Their linked counterpart,
                // stored with OffsetBookingID equal to this booking's ID, is looked up so both
                // sides are reassigned together.
                if (OffsetBookingDataRow.Booking.OffsetBookingID <= 0)
                {
                    //search if there is an offset booking for current booking.
                    Booking OffsetBooking = IUContainer.Resolve<Main>().Booking.Find("OffsetBookingID", OffsetBookingDataRow.Booking.ID, false);
                    if (OffsetBooking != null)
                    {
                        VM.Bookings.Add(new ImportBooking(OffsetBooking));
                    }
                }
            }
            
            // Without user information for the target, nothing further happens, and no dialog is
            // shown.
            if (VM.UserToBeAssigned != null)
            {
                // A target user with a password must have it entered first; an empty password
                // skips the prompt.
                if (!string.IsNullOrEmpty(VM.UserToBeAssigned.Password))
                {
                    ViewModel.Window.PasswordBox PasswordVM = IUContainer.Resolve<ViewModel.Window.PasswordBox>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("MultiUser", "LoadUserPwUserTitle", "Benutzerpasswort eingeben")));
                    PasswordVM.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                    PasswordVM.PasswordBox2Visible = Visibility.Collapsed;
                    UIController.ShowDialog(PasswordVM);

                    // A mismatch shows a warning and returns before the reassignment dialog opens.
                    if (PasswordVM.Password != VM.UserToBeAssigned.Password)
                    {
                        // Inccorect userpassword entered.
                        App.ShowMsgBox(Convert.ToString(lng.GetValue("ManageUser", "EnterUserPWFalse", "")), MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;
                    }
                }

                UIController.ShowDialog(VM);

                // Only a confirmed dialog triggers a reload, and this one runs synchronously,
                // unlike the background reloads elsewhere in this class.
                if (VM.DialogResult == WindowResults.Ok)
                {
                    IUContainer.Resolve<ContentReader>().ReadAll();
                }
            }
        }

        /// <summary>
        ///     Save <see cref="Booking"/> to database.
        /// </summary>
        /// <remarks>
        ///     Determines whether or not the object will be written to the database (update or insert).
        /// </remarks>
        private void SaveBooking(object o, EventArgs e)
        {
            // The sender is expected to be the EditBooking dialog; its Booking is the edited copy.
            ViewModel.Window.EditBooking VM = (ViewModel.Window.EditBooking)o;
            Booking EntryBooking = VM.Booking;
            
            if (EntryBooking == null)
            {
                return;
            }

            using (Main _DA = IUContainer.Resolve<Main>())
            {
                // An ID of zero or less means the booking is not stored yet and is inserted for
                // its date's month; otherwise the row with that ID is updated.
                if (EntryBooking.ID <= 0)
                {
                    _DA.Booking.Insert((byte) EntryBooking.Date.Month, EntryBooking);
                }
                else
                {
                    _DA.Booking.Update(EntryBooking, $"ID={EntryBooking.ID}");
                }

                Booking OffsetBooking = null;                
                // For an offset booking the mirror entry is written too: same data, accounts
                // swapped, opposite kind, linked through OffsetBookingID to the entry's ID. If a
                // mirror already exists, its ID is reused so it is updated rather than duplicated.
                if (EntryBooking.IsOffsetBooking && EntryBooking.OffsetBankAccount != null)
                {
                    // create new booking with inversed kind for offset booking (Balance of bankaccount)
                    OffsetBooking = _DA.Booking.FindAll("OffsetBookingID", EntryBooking.ID.ToString(), true).FirstOrDefault();
                    int OffsetBookingID = OffsetBooking == null ? 0 : OffsetBooking.ID;
                    OffsetBooking = new Booking(EntryBooking);
                    OffsetBooking.ID = OffsetBookingID;
                    OffsetBooking.OffsetBookingID = EntryBooking.ID;
                    OffsetBooking.BankAccount = EntryBooking.OffsetBankAccount;
                    OffsetBooking.OffsetBankAccount = EntryBooking.BankAccount;
                    // Example: an expenditure from account A to account B produces a revenue on B
                    // whose offset account is A.
                    OffsetBooking.Kind = EntryBooking.Kind == Booking.Expenditure ? Booking.Revenue : Booking.Expenditure;
                    if (OffsetBooking.ID > 0)
                    {
                        // Update specific offset booking
                        _DA.Booking.Update(OffsetBooking, $"ID={OffsetBooking.ID}");
                        }
                    else
                    {
                        _DA.Booking.Insert(EntryBooking.Month, OffsetBooking);
                    }
                }
                else
                {
                    // When the booking is no longer an offset booking, or has no offset account,
                    // any existing mirror is deleted, so no orphaned counter-entry remains.
                    OffsetBooking = _DA.Booking.FindAll("OffsetBookingID", EntryBooking.ID, true).FirstOrDefault();
                    if (OffsetBooking != null)
                    {
                        // Purge specific offset booking.
                        _DA.Booking.Delete($"ID={OffsetBooking.ID}");
                        }
                    }

                // Templates are stored only for non-split bookings. The dialog's Booking is the
                // same object that was just saved, so its amount is set to zero only after the
                // database writes.
                if (VM.UseAsTemplate && !VM.Booking.IsSplitBooking)
                {
                    // Save a template with amount 0.
                    VM.Booking.Amount = decimal.Zero;
                    _DA.BookingTemplate.Insert(new BookingTemplate(VM.Booking));
                }
            }

            // Have the reader create all bookings needed and to be displayed in lists.
            Task.Factory.StartNew(() =>
                                  {
                                      IUContainer.Resolve<ContentReader>().ReadAll();
                                  });
        }

        /// <summary>
        ///     Save <see cref="RegularBooking"/> to database.
        /// </summary>
        /// <remarks>
        ///     Determines whether or not the object will be written to the database (update or insert).
        /// </remarks>
        private void SaveRegularBooking(object sender, EventArgs e)
        {
            try
            {
                ViewModel.Window.EditRegularBooking VM = (ViewModel.Window.EditRegularBooking)sender;
                // The reload starts only when CompareTwoRegular returns true; a false result
                // leaves the grid as it is.
                if (IUContainer.Resolve<RegularBooking>().CompareTwoRegular(VM.OriginalBooking, VM.EditBooking))
                {
                    // Have the reader create all bookings needed and to be displayed in lists.
                    Task.Factory.StartNew(() =>
                                          {
                                              IUContainer.Resolve<ContentReader>().ReadAll();
                                          });
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
            }
        }

        /// <summary>
        ///     Save <see cref="RegularBooking"/> new object to database.
        /// </summary>
        private void SaveNewRegularBooking(object sender, EventArgs e)
        {
            try
            {
                ViewModel.Window.EditRegularBooking VM = (ViewModel.Window.EditRegularBooking)sender;
                // A failed write is turned into an exception with a translated message and
                // reported through the catch below.
                if (!IUContainer.Resolve<RegularBooking>().WriteNewRegular(VM.EditBooking))
                {
                    throw new Exception(lng.GetValue("ManageCurrent", "SaveError", "Leider ist beim Speichern ein Fehler aufgetreten."));
                }

                // After the series is stored, CheckAndWriteRegular is run for the current user.
                IUContainer.Resolve<RegularBooking>().CheckAndWriteRegular(ProgramInfo.CurrentUser);
            }
            catch (Exception ex)
            {
                // Errors are shown and logged here; the reload in the finally block runs whether
                // or not the save succeeded.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(ex, true);
            }
            finally
            {
                // Have the reader create all bookings needed and to be displayed in lists.
                Task.Factory.StartNew(() =>
                                      {
                                          IUContainer.Resolve<ContentReader>().ReadAll();
                                      });
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        ///     Create and fill new booking.
        /// </summary>
        private void NewBooking()
        {
            // Reopens a fresh dialog after each save, so several bookings can be entered in a row;
            // only a Cancel result ends the loop.
            bool IsCancel = false;
            WindowController UIController = IUContainer.Resolve<WindowController>();

            while (!IsCancel)
            {
                ViewModel.Window.EditBooking VM = IUContainer.Resolve<ViewModel.Window.EditBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("EditBooking", "NewBookingTitle", "Einnahme oder Ausgabe anlegen")));
                // The handler is detached and the view model disposed at the end of each pass, so
                // handlers do not pile up across iterations.
                VM.CloseViewWithSave += SaveBooking;
                VM.IsTemplateEditing = false;
                VM.IsTitleEnabled = false;
                VM.IsSaveAsTemplateEnabled = true;
                VM.InitialFocusedElementName = ViewModel.Window.EditBooking.FocusedElement.Purpose;
                // Each new booking gets its date from GetDate4NewBooking before the dialog is
                // shown.
                VM.Booking.Date = GetDate4NewBooking();

                UIController.ShowDialog(VM);

                // Any result other than Cancel, including a save, leads to another empty dialog.
                IsCancel = VM.DialogResult == WindowResults.Cancel;
                VM.CloseViewWithSave -= SaveBooking;
                VM.Dispose();
            }
        }

        /// <summary>
        ///     Open edit booking dataview. <see cref="EditBooking(Booking, string, string)"/>
        /// </summary>
        private void EditBooking()
        {
            // There has to be one selected object, otherwise return.
            if (SelectedBookings[0].Booking == null)
            {
                return;
            }

            // Called only through the ribbon command, whose CanEdit guard ensures exactly one
            // selected row.
            EditBooking(SelectedBookings[0].Booking, "Edit", lng.GetValue("EditBooking", "TitleEdit", "Einnahme oder Ausgabe bearbeiten"));
        }

        /// <summary>
        ///     Delete all selected <see cref="Booking"/>s.
        /// </summary>
        private void DeleteBooking()
        {
            // One or more bookings have to be selected at least.
            if (!CanDelete)
            {
                return;
            }

            // One selected booking gets a confirmation naming its purpose; several get a general
            // question. Any answer other than Yes cancels the deletion.
            if (SelectedBookings.Count == 1)
            {
                // Special message for one booking set.
                if (App.ShowMsgBox(Common.ReplaceString(lng.GetValue("Bookings", "DeleteMessageSingle", "Möchten Sie den Eintrag \"#Placeholder#\" wirklich löschen?"),
                                                          "#Placeholder#",
                                                          SelectedBookings[0].Booking.Purpose),
                                     MessageBoxButton.YesNo,
                                     MessageBoxImage.Question) != MessageBoxResult.Yes)
                {
                    return;
                }
            }
            // Regular warning message with multiple selections.
            else if (App.ShowMsgBox(lng.GetValue("Bookings", "DeleteMessageMultiple", "Möchten Sie die markierten Einträge wirklich löschen?"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }

            // Bookings
            foreach (Booking Booking in SelectedBookings.ToList().FindAll(lBookingDataRow => lBookingDataRow.Booking.RegularBookingID <= 0).Select(lBookingDataRow => lBookingDataRow.Booking))
            {
                // Bookings without a RegularBookingID are deleted one by one by ID; rows from a
                // series are collected below and handed to the RegularBooking controller in one
                // call.
                IUContainer.Resolve<Main>().Booking.Delete($"ID={Booking.ID}");
            }

            // RegularBookings
            List<Booking> ToBeDeletedRegulars = SelectedBookings.ToList().FindAll(lBooking => lBooking.Booking.RegularBookingID > 0).Select(lBookingDataRow => lBookingDataRow.Booking).ToList();
            if (ToBeDeletedRegulars.Count > 0)
            {
                IUContainer.Resolve<RegularBooking>().DeleteRegular(ToBeDeletedRegulars, true);
            }

            // The selection is cleared at once, so commands that depend on it are disabled while
            // the reload runs.
            SelectedBookings.Clear();

            // Have the reader create all bookings needed and to be displayed in lists.
            Task.Factory.StartNew(() =>
                                  {
                                      IUContainer.Resolve<ContentReader>().ReadAll();
                                  });
        }

        /// <summary>
        ///     Copy selected booking.
        /// </summary>
        private void CopyBooking()
        {
            // The ribbon's CanEdit guard ensures exactly one selected row; a row without a booking
            // ends the copy.
            if (SelectedBookings[0] == null || SelectedBookings[0].Booking == null)
            {
                return;
            }

            WindowController UIController = IUContainer.Resolve<WindowController>();
            // Copying a series occurrence opens the whole series as a new regular booking; saving
            // goes through SaveNewRegularBooking, which writes a new series.
            if (SelectedBookings[0].Booking.RegularBookingID > 0)
            {
                ViewModel.Window.EditRegularBooking VM = IUContainer.Resolve<ViewModel.Window.EditRegularBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("ManageCurrent", "NewCurrent", "Neue wiederkehrende Einnahme oder Ausgabe anlegen")));
                VM.Booking = IUContainer.Resolve<Main>().RegularBooking.GetSingleContent(ProgramInfo.CurrentUser.ID, SelectedBookings[0].Booking.RegularBookingID);
                VM.CloseViewWithSave += SaveNewRegularBooking;
                UIController.ShowDialog(VM);
            }
            else
            {
                ViewModel.Window.EditBooking VM = IUContainer.Resolve<ViewModel.Window.EditBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("EditBooking", "NewBookingTitle", "Einnahme oder Ausgabe anlegen")));
                // SaveBooking treats ID 0 as an insert. For offset bookings the ID is reset to 0
                // again before saving, so the copy and its mirror are inserted as new records.
                VM.CloseViewWithSave += delegate (object o, EventArgs e)
                {
                    Booking EntryBooking = ((ViewModel.Window.EditBooking)o).Booking;
                    if (EntryBooking == null)
                    {
                        return;
                    }

                    if (EntryBooking.IsOffsetBooking)
                    {
                        // reset id for new entry of offset booking.
                        EntryBooking.ID = 0;
                    }

                    SaveBooking(o, e);
                };
                VM.IsTemplateEditing = false;
                VM.IsTitleEnabled = false;
                VM.IsSaveAsTemplateEnabled = true;
                VM.InitialFocusedElementName = ViewModel.Window.EditBooking.FocusedElement.Purpose;
                // The copy starts with ID 0 and an empty UniqueID, so saving it creates a separate
                // booking.
                VM.Booking = new Booking(SelectedBookings[0].Booking)
                             {
                                 ID = 0,
                                 UniqueID = ""
                             };

                UIController.ShowDialog(VM);
                // ShowDialog returns once the dialog closes, so the view model can be disposed
                // directly afterwards.
                VM.Dispose();
            }
        }
        /// <summary>
        ///     Opens documents that belong to the selected booking.
        /// </summary>
        private void DocumentPreview(object o)
        {
            // The command parameter must be a row; other values and bookings without a positive
            // DocumentID do nothing.
            if (o == null || !(o is ViewModel.Control.BookingDataRow))
            {
                return;
            }

            ViewModel.Control.BookingDataRow Param = (ViewModel.Control.BookingDataRow)o;

            try
            {
                if (Param.Booking == null || Param.Booking.DocumentID <= 0)
                {
                    return;
                }

                ViewModel.Window.ManageDocuments VM = IUContainer.Resolve<ViewModel.Window.ManageDocuments>(new Microsoft.Practices.Unity.ParameterOverride("name", lng.GetValue("MainWindow", "MnuManageDocsTitle", "Dokumentenverwaltung")));
                // The document manager is used only to open the preview; it disposes itself once
                // Initialized fires.
                VM.Initialized += delegate (object lo, EventArgs le)
                {
                    // remove the view model after reload, we dont need it, only here to open the document preview.
                    VM.Dispose();
                };
                // Opens the document with the booking's DocumentID; the two flags select how
                // ManageDocuments starts.
                VM.Initialize(Param.Booking.DocumentID, false, true);
            }
            catch (Exception e)
            {
                App.ShowMsgBox(e.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        ///     Gets executed after repository update has been triggered.
        /// </summary>
        private void RepositoryWasUpdated(object o, EventArgs e)
        {
            // Updates during application startup are ignored; isSwitchToView does the first load
            // once startup ends.
            if (ProgramInfo.IsApplicationOnStartup)
            {
                return;
            }

            // ShownBookings is bound to the UI, so it may only be changed on the dispatcher
            // thread.
            if (Application.Current.Dispatcher.Thread.Equals(Thread.CurrentThread))
            {
                ShowBookings();
            }
            else
            {
                // Calls the same handler again on the UI thread through the matching delegate
                // type, and that call takes the ShowBookings branch.
                Application.Current.Dispatcher.Invoke(new RepositoryUpdatedRaise(RepositoryWasUpdated), o, e);
            }
        }

        /// <summary>
        ///     PropertyChanged event for ProgramInfo <see cref="ProgramInfo"/>.
        /// </summary>
        private void ProgramInfo_PropertyChanged(object o, PropertyChangedEventArgs e)
        {
            // All property changes are ignored during startup, including the
            // IsApplicationOnStartup change itself only while it is still true.
            if (ProgramInfo.IsApplicationOnStartup)
            {
                return;
            }

            switch (e.PropertyName)
            {
                case "SelectedBankAccount":
                    // A change of bank account refreshes only outside search mode and only when
                    // the account really differs; search results are not filtered by account.
                    if (!IsInSearch && (_lastBackAccount == null || !_lastBackAccount.Equals(ProgramInfo.SelectedBankAccount)))
                    {
                        _lastBackAccount = ProgramInfo.SelectedBankAccount;
                        ShowBookings();
                        // This summary replaces the one UpdateShownBookings just set. With null
                        // values its count is zero, and its value is the carry-over when that
                        // setting is on, otherwise a total of zero.
                        GridSummaryItem = CalculateGridSummary(null, true);
                    }
                    break;
                case "IsApplicationOnStartup":
                    // When startup ends, the view is initialised as if it had just been selected.
                    isSwitchToView();
                    break;
                case "CurrentUser":
                    OnPropertyChanged("ChangeUserMappingsUser");
                    break;
            }
        }

        /// <summary>
        ///     PropertyChanged event for Program settings <see cref="ProgramSetting"/>.
        /// </summary>
        private void ProgramSettings_PropertyChanged(object o, PropertyChangedEventArgs e)
        {
            if (ProgramInfo.IsApplicationOnStartup)
            {
                return;
            }

            switch (e.PropertyName)
            {
                case "ShowBalanceForBalanceBankAccount":
                case "ShowBalancePerBooking":
                    // Both settings affect only running balances, and search results have none, so
                    // no refresh is needed while searching.
                    if (!IsInSearch)
                    {
                        ShowBookings();
                    }

                    break;
            }
        }

        /// <summary>
        ///     Gets triggered when Search is done with the particular results.
        /// </summary>
        private void SearchController_SearchCompleted(object sender, Finanzmanager.CustomTypes.EventArgs e)
        {
            // Subscribers are told before the grid changes, so they receive the raw result list in
            // the event arguments.
            SearchCompleted?.Invoke(this, e);
            SelectedBookings.Clear();
            // The selection is cleared first, so the restore step in UpdateShownBookings has
            // nothing to restore and search results start unselected.
            UpdateShownBookings((List<Booking>)e.EventArgument);
            // Clearing the options ends search mode unless SearchText is still set; the next
            // keyword change then builds new options.
            SearchOptions = null;
            if (_SearchController != null)
            {
                // Each run resolves its own controller and subscribes again, so the handler is
                // removed after one use.
                _SearchController.SearchCompleted -= SearchController_SearchCompleted;
            }
        }

        /// <summary>
        ///     Calculate grid summary for particular grid.
        /// </summary>
        private GridSummaryItem CalculateGridSummary(List<Booking> Values, bool UseCarryOver)
        {
            GridSummaryItem Output = new GridSummaryItem();

            try
            {
                // A null list is treated as empty, giving a count of zero and a total of zero.
                if (Values == null)
                {
                    Values = new List<Booking>();
                }

                // The count includes preview bookings, although the total below leaves them out.
                Output.ValueCount = Values.Count;
                Output.Mask = "{0:c2}";

                // The carry-over is shown only when the setting is on, the caller asks for it and
                // no search is active; otherwise the summed total is shown.
                if (ProgramSetting.ConsiderPreviousMonthProfit && UseCarryOver && !IsInSearch)
                {
                    Output.Value = ProgramInfo.CarryOverPrvMonth;
                    Output.Label = lng.GetValue("Global", "Carryover", "Übertrag Vormonat");
                    // Positive values use the revenue colour; zero, negative or non-numeric values
                    // use the expenditure colour.
                    Output.Color = (Color)(Finanzmanager.Utilities.Common.IsNumeric(Output.Value) && Convert.ToDecimal(Output.Value) > 0 ? ProgramSetting.RevenueColor : ProgramSetting.ExpenditureColor);
                }
                else
                {
                    decimal Amount = default;
                    // Previews are left out of the sum. Example: +100, -30 and a preview of +50
                    // give 70, shown in the revenue colour.
                    Values.ForEach(lBooking =>
                                   {
                                       if (!lBooking.IsPreview)
                                       {
                                           Amount += lBooking.AmountWithSign;
                                       }
                                   });

                    Output.Value = Amount;
                    Output.Label = lng.GetValue("Global", "Total", "Gesamtwert");
                    Output.Color = (Color)(Finanzmanager.Utilities.Common.IsNumeric(Output.Value) && Convert.ToDecimal(Output.Value) > 0 ? ProgramSetting.RevenueColor : ProgramSetting.ExpenditureColor);
                }
            }
            catch (Exception e)
            {
                // On error the partly filled summary is still returned, so the grid keeps a
                // summary object.
                App.ShowMsgBox(e, lng.GetValue("Bookings", "ErrorCalculateSummary", "Bei der Berechung der Zusammenfassung trat ein Fehler auf."));
            }

            return Output;
        }

        /// <summary>
        ///     Updates the Grid with the recently selected objects.
        /// </summary>
        /// <param name="Bookings">List of <see cref="Booking"/>.</param>
        private void UpdateShownBookings(List<Booking> Bookings)
        {
            // Selection is saved as bookings, not rows, because rows may be moved, replaced or
            // removed below; it is restored by booking ID.
            List<Booking> BackupSelection = new List<Booking>(SelectedBookings.Select(lBookingDataRow => lBookingDataRow.Booking).ToList());

            Bookings.ForEach(lBooking =>
                             {
                                 // Rows are matched to bookings by booking equality, so existing
                                 // row objects are reused and the grid does not redraw every row.
                                 ViewModel.Control.BookingDataRow bdr = ShownBookings.ToList().Find(leBooking =>
                                                                                                    leBooking != null && leBooking.Booking != null && leBooking.Booking.Equals(lBooking));
                                 // The target position is the booking's index in the new list,
                                 // found by ID. Example: new list [A,B,C], shown [B,C,D]: A is
                                 // missing, so a row is inserted at 0, giving [A,B,C,D]; B and C
                                 // are already at 1 and 2 and are only refreshed.
                                 int IndexOfShouldbeBefore = Bookings.FindIndex(llBooking => llBooking.ID.Equals(lBooking.ID));
                                 int CurrentIndex = ShownBookings.IndexOf(bdr);

                                 // New rows already carry computed values and return early;
                                 // existing rows fall through to the refresh below.
                                 if (bdr == null)
                                 {
                                     bdr = GetBookingDataRow(lBooking, Bookings);
                                     // add new booking to list.
                                     if (IndexOfShouldbeBefore >= ShownBookings.Count)
                                     {
                                         // insert object to end of list.
                                         ShownBookings.Add(bdr);
                                     }
                                     else
                                     {
                                         // insert object to position before leBooking object.
                                         ShownBookings.Insert(IndexOfShouldbeBefore, bdr);
                                     }

                                     return;
                                 }
                                 else if (bdr != null && IndexOfShouldbeBefore != CurrentIndex)
                                 {
                                     // An index past the end is clamped to the last position,
                                     // because Move needs an existing slot.
                                     if (IndexOfShouldbeBefore >= ShownBookings.Count)
                                     {
                                         IndexOfShouldbeBefore = ShownBookings.Count <= 0 ? 0 : ShownBookings.Count - 1;
                                     }
                                     ShownBookings.Move(CurrentIndex, IndexOfShouldbeBefore);
                                 }
                                 // Balances are recalculated for every existing row, since an
                                 // added or removed booking changes the running sums of the rows
                                 // after it.
                                 bdr.RefreshObject(GetBookingDataRow(lBooking, Bookings));
                             });

            // remove old booking from list.
            List<ViewModel.Control.BookingDataRow> ToRemove = new List<ViewModel.Control.BookingDataRow>();

            // Rows whose booking is not in the new list are collected first, because the
            // collection cannot be changed while it is being enumerated. In the example above, D
            // is removed.
            ShownBookings.ToList().ForEach(lBookingDataRow =>
                                           {
                                               Booking booking = Bookings.Find(leBooking => leBooking.Equals(lBookingDataRow.Booking));
                                               if (booking == null)
                                               {
                                                   // Set booking to mark object for delete
                                                   ToRemove.Add(lBookingDataRow);
                                               }
                                           });

            // When every row is removed, a single Clear replaces the individual removals.
            if (ToRemove.Count.Equals(ShownBookings.Count))
            {
                // No need to search after objects, all ca be removed.
                ShownBookings.Clear();
            }
            else
            {
                ToRemove.ForEach(lBooking => ShownBookings.Remove(lBooking));
            }

            // Restore previous selection. <see cref="BackupSelection"/>
            if (BackupSelection != null && BackupSelection.Count > 0)
            {
                SelectedBookings.Clear();
                BackupSelection.ForEach(lBooking =>
                                        {
                                            // Restored rows are matched by booking ID; selected
                                            // bookings that no longer exist stay unselected.
                                            ViewModel.Control.BookingDataRow leBooking = ShownBookings.ToList().Find(llBooking => llBooking.Booking.ID.Equals(lBooking.ID));
                                            if (leBooking != null)
                                            {
                                                SelectedBookings.Add(leBooking);
                                            }
                                        });
            }

            // The summary is recalculated after every refresh, whether or not rows were added or
            // removed.
            GridSummaryItem = CalculateGridSummary(ShownBookings.Select(lBookingDataRow => lBookingDataRow.Booking).ToList(), !IsInSearch);

            // Verify highlighted bookings against highlighted bookings list and cleanup if needed.
            VerifyHighlightState(null, ShownBookings.ToList());
        }

        /// <summary>
        ///     Shown bookings collection changed
        /// </summary>
        private void ShownBookings_Changed(object o, NotifyCollectionChangedEventArgs e)
        {
            // Collection changes are passed on as a change of the ShownBookings property, so
            // bindings on the property itself, not only on the collection, update.
            OnPropertyChanged("ShownBookings");
        }

        /// <summary>
        ///     Fired when swiping right with mouse right by mouse gesture.
        /// </summary>
        private void SwipeRightMousebuttonRight()
        {
            // Month changes are blocked while the reader runs, because it is loading the current
            // month.
            if (IUContainer.Resolve<ContentReader>().IsBusy)
            {
                // Dont change months when reader is busy
                return;
            }

            // Going forward from month 12 changes year and month in one call. Example: month 12 of
            // year Y becomes month 1 of Y+1.
            if (ProgramInfo.SelectedMonth == 12)
            {
                // From December the year goes up and the month moves to January.
                ProgramInfo.ChangeYearAndMonth(Convert.ToInt32(ProgramInfo.SelectedYear) + 1, 1);
            }
            else
            {
                // Other months just move forward by one.
                ProgramInfo.SelectedMonth = Convert.ToByte(ProgramInfo.SelectedMonth + 1);
            }
        }

        /// <summary>
        ///     Fired when swiping left with mouse right by mouse gesture.
        /// </summary>
        private void SwipeRightMousebuttonLeft()
        {
            // Same reader guard as the forward swipe.
            if (IUContainer.Resolve<ContentReader>().IsBusy)
            {
                // Dont change months when reader is busy
                return;
            }

            // Going back from month 1 gives month 12 of the previous year.
            if (ProgramInfo.SelectedMonth == 1)
            {
                // From January the year goes down and the month moves to December.
                ProgramInfo.ChangeYearAndMonth(Convert.ToInt32(ProgramInfo.SelectedYear) - 1, 12);
            }
            else
            {
                ProgramInfo.SelectedMonth = Convert.ToByte(ProgramInfo.SelectedMonth - 1);
            }
        }

        /// <summary>
        ///     Creates grid with bookings and balance calculations.
        /// </summary>
        public void ShowBookings()
        {
            // Outside search mode the grid shows the month's bookings, filtered to the selected
            // account when its ID is positive; an account with ID zero or less shows all of them.
            if (!IsInSearch)
            {
                // A copy is made so that UpdateShownBookings never works on ProgramInfo's own
                // list.
                List<Booking> Displayable = new List<Booking>(ProgramInfo.MonthBookings);
                if (ProgramInfo.SelectedBankAccount != null && ProgramInfo.SelectedBankAccount.ID > 0)
                {
                    Displayable = ProgramInfo.MonthBookings.FindAll(lBooking => lBooking.BankAccount != null && lBooking.BankAccount.ID == ProgramInfo.SelectedBankAccount.ID);
                }

                UpdateShownBookings(Displayable);
            }
            else
            {
                // A running search ignores further calls, such as the repeated calls caused by
                // data binding.
                if (_SearchController != null && _SearchController.IsBusy)
                {
                    // Breakup to allow double calls from data binding
                    return;
                }

                // Options already set by a caller are used as they are; options are built from the
                // keyword and the visible grid columns only when none exist.
                if (SearchOptions == null)
                {
                    // build options.
                    SearchOptions = new SearchOptions
                                    {
                                        IncludeAllAllowedUser = false,
                                        Keyword = _SearchText,
                                        IgnoreFormUntil = true
                                    };

                    // Get visible columns and adjust search options based on these.
                    List<string> Columns = new List<string>
                                           {
                                               "Booking.Date",
                                               "Booking.UniqueID",
                                               "Booking.BankAccount.Name",
                                               "Booking.KindTranslated",
                                               "Booking.AmountWithSign",
                                               "Booking.Purpose",
                                               "Booking.Category.FullName",
                                               "Booking.Notice"
                                           };
                    foreach (string ColumnName in Columns)
                    {
                        // Columns bound through the row's Booking are looked up by full path
                        // first; if the view does not know that name, the path without "Booking."
                        // is tried.
                        bool? isVisible = View.Usercontrol.Workspace.Bookings.IsColumnVisible(ColumnName);
                        if (!isVisible.HasValue)
                        {
                            // for none Booking objects.
                            isVisible = View.Usercontrol.Workspace.Bookings.IsColumnVisible(ColumnName.Replace("Booking.", ""));
                        }

                        // A column whose visibility is still unknown counts as hidden, so that
                        // field is left out of the search.
                        switch (ColumnName)
                        {
                            case "Booking.Date":
                                SearchOptions.IncludeDate = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.BankAccount.Name":
                                SearchOptions.IncludeBankAccount = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.KindTranslated":
                                SearchOptions.IncludeKind = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.AmountWithSign":
                                SearchOptions.IncludeAmount = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.Purpose":
                                SearchOptions.IncludePurpose = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.Category.FullName":
                                SearchOptions.IncludeCategory = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.Notice":
                                SearchOptions.IncludeNotice = isVisible.HasValue && isVisible.Value;
                                break;
                            case "Booking.Tags":
                                SearchOptions.IncludeTags = isVisible.HasValue && isVisible.Value;
                                break;
                        }
                    }
                }

                // A new controller is resolved for each search; its completion handler removes the
                // subscription again.
                _SearchController = IUContainer.Resolve<Search>();
                _SearchController.SearchCompleted += SearchController_SearchCompleted;
                _SearchController.RunSearch(SearchOptions);

                // Writing the keyword back can call ShowBookings again through the SearchText
                // setter, which skips the refresh while the controller reports busy.
                if (!String.Equals(SearchText, SearchOptions.Keyword))
                {
                    // Set SearchText as keyword for further use.
                    SearchText = SearchOptions.Keyword;
                }
            }
        }

        /// <summary>
        ///     Called after selecting view.
        /// </summary>
        public override void isSwitchToView()
        {
            // Skipped during startup; ProgramInfo_PropertyChanged calls this again when
            // IsApplicationOnStartup changes.
            if (ProgramInfo.IsApplicationOnStartup)
            {
                return;
            }

            // When highlights are remembered, they are loaded from MetaDatabase, and a null result
            // becomes an empty list.
            if (ProgramSetting.RememberHighlightedBookingsInBookingsView)
            {
                List<int> High = IUContainer.Resolve<MetaDatabase>().GetHighlightedBookings();
                HighlightedBookings = High != null ? High : new List<int>();
            }
            else
            {
                // Otherwise VerifyHighlightState runs with no rows, so its only effect is writing
                // the current list back to MetaDatabase.
                VerifyHighlightState(false, new List<ViewModel.Control.BookingDataRow>());
            }

            // A new selection collection replaces the old one, so the view starts with nothing
            // selected.
            SelectedBookings = new ObservableCollection<ViewModel.Control.BookingDataRow>();
            ShowBookings();
            // The list of users to reassign to depends on the current user, which may have changed
            // since the view was last shown.
            OnPropertyChanged("ChangeUserMappingsUser");
        }

        /// <summary>
        ///     Change the value <paramref name="Value"/> to multiple <see cref="Booking"/>s selection <paramref name="Bookings"/>.
        /// </summary>
        /// <remarks>
        ///     The category of split bookings is not changed; a message informs about them.
        /// </remarks>
        /// <param name="Bookings"><see cref="Booking"/>s which will be changed</param>
        /// <param name="Value"><see cref="object"/> New category value</param>
        public void ChangeMultipleBookings(List<object> Bookings, object Value)
        {
            // Set when any split booking was skipped, so one message covers all of them after the
            // loop.
            bool SplitEditError = false;
            if (Bookings != null && Value != null)
            {
                // Single changes to selected booking.
                foreach (object Row in Bookings)
                {
                    // Items that are not grid rows are skipped; the list comes from the view as
                    // plain objects.
                    if (!(Row is ViewModel.Control.BookingDataRow))
                    {
                        continue;
                    }

                    Booking EditBooking = ((ViewModel.Control.BookingDataRow)Row).Booking;
                    // The type of Value selects the field to change: Category, BankAccount, or an
                    // object with Identifier and Value properties whose Identifier is "Purpose".
                    Type HandOver = Value.GetType();
                    if (HandOver == typeof(Category))
                    {
                        // Change booking category.
                        // Check if booking is split booking before continuing editing.
                        if (EditBooking.IsSplitBooking)
                        {
                            // Split bookings keep their categories; the row is skipped without an
                            // update.
                            SplitEditError = true;
                            continue;
                        }
                        else if (EditBooking.Category != null && EditBooking.Category.ID == ((Category)Value).ID)
                        {
                            // Do not change the same category, it doesn't exists.
                            continue;
                        }
                        EditBooking.Category = (Category)Value;
                    }
                    else if (HandOver == typeof(BankAccount))
                    {
                        // Change multiple bankaccount
                        if ((EditBooking.BankAccount == null && ((BankAccount)Value).ID <= 0) || (EditBooking.BankAccount != null && EditBooking.BankAccount.ID == ((BankAccount)Value).ID))
                        {
                            // Do not change same bankaccount, it doesnt exist.
                            continue;
                        }
                        // An account with ID zero or less clears the booking's account. A booking
                        // with no account is skipped when cleared again, and one with the same
                        // account ID is skipped when that account is set again.
                        EditBooking.BankAccount = ((BankAccount)Value).ID <= 0 ? null : (BankAccount)Value;
                    }
                    else if (HandOver.GetProperty("Identifier") != null && HandOver.GetProperty("Value") != null && HandOver.GetProperty("Identifier").GetValue(Value).ToString().Equals("Purpose"))
                    {
                        // Change purpose.
                        EditBooking.Purpose = HandOver.GetProperty("Value").GetValue(Value).ToString();
                    }

                    // Every row that reaches this point is written, including rows whose value
                    // type matched none of the branches above.
                    IUContainer.Resolve<Main>().Booking.Update(EditBooking, $"ID={EditBooking.ID}");
                }
            }

            if (SplitEditError)
            {
                // Information about split editing error
                App.ShowMsgBox(lng.GetValue("Bookings", "ChangeCategoryMultipleSplitBookingError", ""));
            }

            // Any non-empty list starts a background reload, even when Value was null and nothing
            // was written.
            if (Bookings != null && Bookings.Count > 0)
            {
                Task.Factory.StartNew(() =>
                                      {
                                          IUContainer.Resolve<ContentReader>().ReadAll();
                                      });
            }
        }

        #endregion

        #endregion

        #region Methoden (Event)

        /// <summary>
        /// Matches RepositoryWasUpdated's signature, so the handler can be passed to
        /// Dispatcher.Invoke.
        /// </summary>
        private delegate void RepositoryUpdatedRaise(object o, EventArgs e);

        private delegate void PropertyChangedRaise(object sender, PropertyChangedEventArgs e);

        #endregion

        /// <summary>
        /// Removes the three global subscriptions made in the constructor; without this the
        /// static-like ProgramInfo and ProgramSetting objects would keep calling into a disposed
        /// workspace.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            ProgramInfo.RepositoryUpdated -= RepositoryWasUpdated;
            ProgramInfo.PropertyChanged -= ProgramInfo_PropertyChanged;
            ProgramSetting.PropertyChanged -= ProgramSettings_PropertyChanged;
        }
    }
}
