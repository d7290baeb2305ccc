/*
 * Reads a bank statement file (CSV or MT940) into a list of import bookings, prepares each entry
 * on a background worker, and writes the entries the user keeps selected into the database.
 * Choosing a file runs OpenAndReadFile, which parses the file and starts the worker. The worker
 * assigns stored bank accounts, applies import rules, finds or plans categories and flags entries
 * that are already stored, then hands the finished list to ImportBookings. Categories that do not
 * exist yet are collected in CategoriesToCreate during that pass and are only inserted by
 * ImportBookingsIntoDatabase, so reading must happen before importing. CanExecuteBtn blocks every
 * command while the worker runs, and changing any processing option empties the list so the file
 * has to be read again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Finanzmanager.Contracts.Import;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities;
using Finanzmanager.Classes;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Import.Rule.Model;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using Microsoft.Win32;
using Finanzmanager.View.Window;
using System.IO;
using Finanzmanager.Classes.Helper.View;
using Common = Finanzmanager.Classes.Functions.Common;
using BankAccount = Finanzmanager.Model.BankAccount;
using Rule = Finanzmanager.Import.Rule.Model.Rule;

namespace Finanzmanager.ViewModel.Window
{
    /// <summary>
    /// Window view model for the file import. Commands, AttachedCommands, IUContainer, lng and
    /// OnPropertyChanged come from the base class, and the view binds to the properties below.
    /// </summary>
    public class ImportFile : ViewModelBase
    {
        #region Points

        /// <summary>
        /// Score for a full case-insensitive match of a compared section. CompareSection multiplies
        /// it by the section weight, so an identical purpose gives 10 × 1.5 = 15. SetCategory(…,
        /// UserContent) also uses it as the minimum total a category needs before it is chosen.
        /// </summary>
        private const double PointsTextMatch = 10;
        /// <summary>
        /// Base score when one word of the import value equals one word of an existing value.
        /// CompareSection scales it down by the length ratio, so it usually stays far below 1.
        /// </summary>
        private const double PointsWordMatch = 1;
        /// <summary>
        /// Base score when a word of the import value is contained inside a longer word of the
        /// existing value. It is scaled like PointsWordMatch.
        /// </summary>
        private const double PointsWordInStr = 0.4;
        /// <summary>
        /// Date part scores: day and month give 0.4 each and year gives 0.2, so a fully equal
        /// parsed date adds up to 1.0 before the section weight is applied.
        /// </summary>
        private const double PointsDayMatch = 0.4;
        private const double PointsMonthMatch = 0.4;
        private const double PointsYearMatch = 0.2;
        /// <summary>
        /// Section weights for the category scoring: purpose 1.5, notice 0.8 and amount 0.4. The
        /// date section is also weighted with PointsMultiNot, so an identical date string scores 10
        /// × 0.8 = 8.
        /// </summary>
        private const double PointsMultiVer = 1.5;
        private const double PointsMultiKat = 5;
        private const double PointsMultiNot = 0.8;
        private const double PointsMultiBet = 0.4;
        private const double PointsMultiDat = 0.4;

        #endregion

        /// <summary>
        /// Category ID that is accepted for import even though it is not positive. It is excluded
        /// from category creation in ImportBookingsIntoDatabase and passes the insert check there.
        /// </summary>
        private const int NoCategoryId = -2;

        #region Fields

        /// <summary>
        /// Backing list of the grid. It is replaced as a whole rather than edited, so bindings
        /// react through the ImportBookings setter.
        /// </summary>
        private List<ImportBooking> _ImportBookings = new List<ImportBooking>();
        /// <summary>
        /// Cache filled lazily by AllBankAccounts. It is fetched again whenever it is empty.
        /// </summary>
        private List<BankAccount> _AllBankAccounts = new List<BankAccount>();

        /// <summary>
        /// Worker that processes a freshly read file. A new one is only created when none exists or
        /// the previous one is idle.
        /// </summary>
        private BackgroundWorker _BGW_ProcessBookings = null;

        /// <summary>
        /// Progress bar range. It is set to the number of parsed entries, and PBValue grows by one
        /// per processed entry.
        /// </summary>
        private int _PBMax = 0;
        private int _PBValue = 0;

        private bool _ShowProgressPopup = false;
        private bool _ApplyImportRules = true;
        private bool _CreateNotExistingCategories = true;
        /// <summary>
        /// Defaults to true, which means the similarity search against existing bookings is
        /// switched off unless the user enables it.
        /// </summary>
        private bool _StopTryingToFindCategory = true;

        #endregion

        #region Properties

        /// <summary>
        /// Set to false at the start of the worker run and back to true when it completes. Every
        /// command's can-execute check includes it, so nothing can be started while entries are
        /// processed.
        /// </summary>
        public bool CanExecuteBtn { get; private set; } = true;

        /// <summary>
        /// Categories planned during processing that are not in the database yet (ID not positive).
        /// It is reset at the start of each worker run and locked by SetCategory because entries
        /// are processed in parallel. ImportBookingsIntoDatabase finds entries here by Guid and
        /// inserts them.
        /// </summary>
        private List<Category> CategoriesToCreate { get; set; } = new List<Category>();

        #endregion

        #region Contructors / Destructors

        /// <summary>
        /// The name and container are passed to the base class, and the commands are built right
        /// away so the view can bind to them.
        /// </summary>
        public ImportFile(string name, IUnityContainer unityContainer)
            : base(name, unityContainer)
        {
            this.CreateCommands();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Entries shown in the grid. After a run it holds the worker's result list, and the option
        /// setters replace it with an empty list.
        /// </summary>
        public List<Finanzmanager.Model.ImportBooking> ImportBookings
        {
            get { return this._ImportBookings; }
            set
            {
                this._ImportBookings = value;
                this.OnPropertyChanged("ImportBookings");
            }
        }

        public int PBMax
        {
            get { return this._PBMax; }
            set
            {
                this._PBMax = value;
                this.OnPropertyChanged("PBMax");
            }
        }

        public int PBValue
        {
            get { return this._PBValue; }
            set
            {
                this._PBValue = value;
                this.OnPropertyChanged("PBValue");
            }
        }

        public bool ShowProgressPopup
        {
            get { return this._ShowProgressPopup; }
            set
            {
                this._ShowProgressPopup = value;
                this.OnPropertyChanged("ShowProgressPopup");
            }
        }

        /// <summary>
        /// Changing this option empties the list, because the processed entries depend on it: with
        /// the option off, categories without a stored ID are dropped during processing.
        /// </summary>
        public bool CreateNotExistingCategories
        {
            get { return this._CreateNotExistingCategories; }
            set
            {
                this._CreateNotExistingCategories = value;
                this.OnPropertyChanged("CreateNotExistingCategories");

                this.ImportBookings = new List<ImportBooking>();
            }
        }

        /// <summary>
        /// The getter also requires a valid license, so without one import rules are skipped no
        /// matter what was stored. The setter empties the list so the file is processed again with
        /// the new setting.
        /// </summary>
        public bool ApplyImportRules
        {
            get { return this._ApplyImportRules && ProgramSetting.HasValidLicense; }
            set
            {
                this._ApplyImportRules = value;
                this.OnPropertyChanged("ApplyImportRules");

                this.ImportBookings = new List<ImportBooking>();
            }
        }

        /// <summary>
        /// Loads the accounts through the Main data access on first use, or again whenever the
        /// cache is null or empty. ApplyRuleDataFields and EditItem look accounts up by ID here.
        /// </summary>
        private List<BankAccount> AllBankAccounts
        {
            get
            {
                if ((this._AllBankAccounts == null) || (this._AllBankAccounts.Count <= 0))
                {
                    this._AllBankAccounts = this.IUContainer.Resolve<Main>().BankAccount.GetAll();
                }
                return this._AllBankAccounts;
            }
        }

        /// <summary>
        /// Builds a rule view model for the current user on every read, so each evaluation loads
        /// the rules anew. It is refreshed through OnPropertyChanged after the rule dialog closes.
        /// </summary>
        public bool FaultyRulesExists
        {
            get
            {
                var Rules = new Import.Rule.ViewModel.MainWindow(ProgramInfo.CurrentUser.ID).Rules.ToList();

                if (Rules.Count <= 0)
                    return false;

                // True as soon as one rule reports IsValid as false.
                return Rules.Find(lRule => !lRule.IsValid) == null ? false : true;
            }
        }


        /// <summary>
        /// Unlike the other options, the setter returns early when the value does not change, so
        /// the list is only emptied on a real change.
        /// </summary>
        public bool StopTryingToFindCategory
        {
            get
            {
                return this._StopTryingToFindCategory;
            }
            set
            {
                if (this._StopTryingToFindCategory == value)
                    return;

                this._StopTryingToFindCategory = value;

                this.OnPropertyChanged("StopTryingToFindCategory");

                this.ImportBookings = new List<ImportBooking>();
            }
        }
        #endregion

        #region Methodes

        /// <summary>
        /// Both collections are cleared first so they hold only the entries added here. Each
        /// command key must match a case in CommandFired.
        /// </summary>
        private void CreateCommands()
        {
            this.Commands.Clear();

            this.AttachedCommands.Clear();
            // Opening the edit dialog by double-click is only possible while entries are listed
            // and no worker run is active.
            this.AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand()
            {
                ExecuteDelegate = this.RowDoubleClick,
                CanExecuteDelegate = o => (this.ImportBookings.Count > 0) && this.CanExecuteBtn
            });

            // CommandFired dispatches on the string form of the command parameter, which has to
            // equal one of these keys. The third argument differs between the commands and is
            // passed through to RelayCommand as given.
            this.Commands.Add("BtnReadFile", new Finanzmanager.Utilities.CustomTypes.Command(
                      "BtnReadFile",
                      lng.GetValue("ImportFile", "BtnReadFile", "Datei auswählen"),
                      new RelayCommand(this.CommandFired, o => this.CanExecuteBtn, false)));

            // Import needs at least one listed entry. Whether an entry is actually written is
            // decided per entry by ImportMe in ImportBookingsIntoDatabase.
            this.Commands.Add("BtnImport", new Finanzmanager.Utilities.CustomTypes.Command(
                      "BtnImport",
                      lng.GetValue("ImportFile", "BtnImport", "Ausgewählte Einträge importieren"),
                      new RelayCommand(this.CommandFired, o => (this.ImportBookings.Count > 0) && this.CanExecuteBtn, true)));

            // The rule editor can only be opened with a valid license, which matches the license
            // condition inside ApplyImportRules.
            this.Commands.Add("BtnImportRules", new Finanzmanager.Utilities.CustomTypes.Command(
                    "BtnImportRules",
                    lng.GetValue("ImportFile", "BtnImportRules", "Importregeln"),
                    new RelayCommand(this.CommandFired, o => this.CanExecuteBtn && ProgramSetting.HasValidLicense, false)));
        }

        /// <summary>
        /// Null or unknown parameters are ignored.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
                return;

            switch (Parameter.ToString())
            {
                case "BtnReadFile":
                    this.OpenAndReadFile();
                    break;

                // Groups every known bank account under its user, because the rule editor expects
                // the accounts per user. The dictionary uses the User objects themselves as keys.
                case "BtnImportRules":
                    // Erstellen einer [Dictionary<User, List<BankAccount>>] --> alle Banken mit ihren jeweilgen User
                    Dictionary<User, List<BankAccount>> UserBankAccounts = new Dictionary<User, List<BankAccount>>();
                    this.AllBankAccounts.ForEach(lBankAccount =>
                    {
                        if (!UserBankAccounts.ContainsKey(lBankAccount.User))
                        {
                            UserBankAccounts.Add(lBankAccount.User, new List<BankAccount>());
                        }

                        UserBankAccounts[lBankAccount.User].Add(lBankAccount);
                    });

                    // The rule view model is resolved through the container, and these overrides
                    // supply its constructor arguments by parameter name. The names must match the
                    // constructor of that view model.
                    Import.Rule.ViewModel.MainWindow ImportRuleViewModel = this.IUContainer.Resolve<Import.Rule.ViewModel.MainWindow>(new ResolverOverride[]
                    {
                        new ParameterOverride("UserId", ProgramInfo.CurrentUser.ID),
                        new ParameterOverride("HasValidLicense", ProgramSetting.HasValidLicense),
                        new ParameterOverride("Categories", ProgramInfo.Categories),
                        new ParameterOverride("Users", ProgramInfo.ProgramUser),
                        new ParameterOverride("BankAccounts", UserBankAccounts),
                        new ParameterOverride("Tags", ProgramInfo.Tags)
                    });

                    Import.Rule.View.MainWindow ImportRuleWindow = this.IUContainer.Resolve<Import.Rule.View.MainWindow>();
                    ImportRuleWindow.DataContext = ImportRuleViewModel;
                    // Blocks until the rule window closes. Afterwards the faulty-rules indicator
                    // is re-read, because the user may have changed the rules.
                    ImportRuleWindow.ShowDialog();

                    this.OnPropertyChanged("FaultyRulesExists");

                    break;

                case "BtnImport":
                    this.ImportBookingsIntoDatabase();
                    break;
            }
        }

        /// <summary>
        /// Runs on the UI thread. Only parsing happens here; all further processing is handed to
        /// the background worker together with the reference data loaded below.
        /// </summary>
        private void OpenAndReadFile()
        {
            try
            {
                OpenFileDialog FileDialog = new OpenFileDialog();
                // The file is parsed according to the chosen filter, not its extension, so a .txt
                // file is read as CSV with the first filter and as MT940 with the second.
                FileDialog.Filter = "CSV oder Textdatei (*.csv, *.txt)|*.csv;*.txt|MT940 Format (*.txt, *.940, *.sta)|*.txt;*.940;*.sta";

                if (FileDialog.ShowDialog() == true)
                {
                    // Empties the list before parsing, so a cancelled dialog keeps the old entries
                    // but a confirmed one always starts from an empty grid.
                    this.ImportBookings = new List<ImportBooking>();
                    IImport importInterface = this.IUContainer.Resolve<IImport>();

                    List<ImportBooking> Res = null;

                    // Prüfen ob die gewählte Datei eine csv, oder eine Textdatei ist
                    FileInfo FileInfo = new FileInfo(FileDialog.FileName);

                    // A file without an extension is rejected by throwing, which the catch below
                    // turns into a message box.
                    if (FileInfo == null)
                        throw new Exception("[FileInfo] is nothing!");
                    if (string.IsNullOrWhiteSpace(FileInfo.Extension))
                        throw new Exception("[FileInfo.Extension] is IsNullOrWhiteSpace");

                    // FilterIndex is 1-based, so 1 is the CSV/text filter. The CSV reader also
                    // receives the license flag, while the MT940 reader gets only the file name.
                    if (FileDialog.FilterIndex == 1)
                    {
                        Res = importInterface.ReadCSV(FileDialog.FileName, ProgramSetting.HasValidLicense);
                    }
                    else
                    {
                        Res = importInterface.ReadMT940(FileDialog.FileName);
                    }

                    // All stored bookings serve as the reference for duplicate detection and for
                    // the category scoring. They are loaded once here instead of once per entry.
                    List<Booking> AlgemeingueltigeBuchungen = this.IUContainer.Resolve<Main>().Booking.GetAll(false);
                    List<BankAccount> AllBankaccounts = this.IUContainer.Resolve<Main>().BankAccount.GetAll();

                    // If the reader returns null, nothing is processed and the already emptied
                    // list stays empty.
                    if (Res != null)
                    {
                        // Progressbar einstellen
                        this.PBValue = 0;
                        // Each processed entry reports one progress step, so PBValue reaches
                        // exactly Res.Count.
                        this.PBMax = Res.Count;

                        this.ShowProgressPopup = true;

                        // If a previous run is still busy, no second worker is started, so two
                        // runs never write to the list at the same time.
                        if ((this._BGW_ProcessBookings == null) || (!this._BGW_ProcessBookings.IsBusy))
                        {
                            this._BGW_ProcessBookings = new BackgroundWorker();
                            this._BGW_ProcessBookings.DoWork += _BGW_ProcessBookings_DoWork;
                            this._BGW_ProcessBookings.ProgressChanged += BGW_ProcessBookings_ProgressChanged;
                            this._BGW_ProcessBookings.RunWorkerCompleted += BGW_ProcessBookings_RunWorkerCompleted;
                            this._BGW_ProcessBookings.WorkerSupportsCancellation = true;
                            this._BGW_ProcessBookings.WorkerReportsProgress = true;

                            // Ermöglicht die Übergabe von mehreren Parametern
                            List<object> Parameters = new List<object>();
                            Parameters.Add(Res);                    // ImportBookings
                            Parameters.Add(AlgemeingueltigeBuchungen);  // Richtwerte für den Kategorievergleich
                            Parameters.Add(AllBankaccounts);


                            this._BGW_ProcessBookings.RunWorkerAsync(Parameters);
                        }
                    }
                }
            }
            catch (Exception er)
            {
                // The user sees the message first, and then the exception is wrapped with the
                // method name and passed to the global handler.
                App.ShowMsgBox(er.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);

                App.GlobalExceptionHandler(
                          Common.CreateNewException("Function [OpenAndReadFile]", er),
                          true);
            }
        }

        /// <summary>
        /// Writes every entry marked ImportMe. The loop runs on a task while a modal busy window
        /// blocks the UI thread. After the task, a continuation shows warnings about entries that
        /// were skipped and reloads the program content in the background.
        /// </summary>
        private void ImportBookingsIntoDatabase()
        {
            BusyIndicator frmBusyIndicator = new BusyIndicator(Application.Current.MainWindow)
            {
                BusyIndicatorText = lng.GetValue("ImportFile", "ImportBookings", "")
            };

            // Local helpers so the task and the continuation can close the busy window and reload
            // content without extra fields.
            void CloseBusyIndicator() => frmBusyIndicator.Close();
            void ReadAsync() => this.IUContainer.Resolve<ContentReader>().ReadAll();

            try
            {
                // Both flags are captured by the task, which sets them, and read by the
                // continuation, which only starts after the task has finished.
                bool NoCategory = false;
                bool NoDate = false;

                Task.Factory.StartNew(() =>
                {
                    try
                    {
                        // One data access instance is used for all inserts and disposed after the
                        // loop.
                        using (Main dal = this.IUContainer.Resolve<Main>())
                        {
                            foreach (ImportBooking ImportBooking in this.ImportBookings)
                            {
                                // Ladezustand update
                                Application.Current.Dispatcher.Invoke(() => frmBusyIndicator.BusyIndicatorAdditionalInfoText = string.Format("{0}/{1}", this.ImportBookings.IndexOf(ImportBooking), this.ImportBookings.Count));

                                // Entries the user unchecked, or that were already imported in an
                                // earlier pass, are skipped.
                                if (!ImportBooking.ImportMe) continue;

                                // An entry is only written with a category and a date other than
                                // DateTime.MinValue. The dates are compared by their short date
                                // strings.
                                if ((ImportBooking.Category != null)
                                    && (ImportBooking.Date.ToShortDateString() != DateTime.MinValue.ToShortDateString()))
                                {
                                    #region Kategorie anlegen ebenso die darüber liegende Hierarchieebene sofern noch nicht vorhanden
                                    // Creates a category planned during processing (ID not
                                    // positive, not the special ID) only when creation is enabled.
                                    // The entry's category is looked up by Guid in
                                    // CategoriesToCreate; if it is not found there, nothing is
                                    // created and the entry later fails the ID check. When several
                                    // entries share the same planned object, the first insert
                                    // gives it an ID, so later entries skip this block.
                                    if ((ImportBooking.Category.ID != NoCategoryId) && (ImportBooking.Category.ID <= 0) && this.CreateNotExistingCategories)
                                    {
                                        Category Category = this.CategoriesToCreate.Find(lCategory => lCategory.Guid == ImportBooking.Category.Guid);

                                        if (Category != null)
                                        {
                                            // A planned parent is inserted first, so the child can
                                            // be stored with a parent that already has a database
                                            // ID.
                                            if ((Category.Parent != null) && (Category.Parent.ID <= 0))
                                            {
                                                Category UmbrellaCategory = this.CategoriesToCreate.Find(lCategory => lCategory.Guid == Category.Parent.Guid);

                                                if (UmbrellaCategory == null)
                                                    throw new Exception(string.Format("Parent category not found in list!{0}{1}", Environment.NewLine, Category.Parent.Name));

                                                // A failed insert, or one that leaves the ID not
                                                // positive, throws. The outer catch of the task then
                                                // ends the whole import loop.
                                                if (!dal.Category.Insert(UmbrellaCategory) || (UmbrellaCategory.ID <= 0))
                                                    throw new Exception(string.Format("Unable to create category!{0}{1}", Environment.NewLine, Category.Parent.Name));

                                                // Relinks the child to the parent object that was
                                                // just stored, which now carries the new ID.
                                                Category.Parent = UmbrellaCategory;
                                            }

                                            if (!dal.Category.Insert(Category) || (Category.ID <= 0))
                                                throw new Exception(string.Format("Unable to create category!{0}{1}", Environment.NewLine, Category.Name));
                                        }
                                    }

                                    // Wenn dennoch keine Kategorie in [ImportBooking] gesetzt wurde [Category], wenn diese vorher noch nicht existierte
                                    if ((ImportBooking.Category != null) && (ImportBooking.Category.ID <= 0) && !this.CreateNotExistingCategories)
                                    {
                                        ImportBooking.Category = null;
                                    }
                                    #endregion

                                    // Only stored categories or the special ID reach the insert.
                                    // The month of the booking date is passed as a byte, so a date
                                    // in March passes 3.
                                    if ((ImportBooking.Category != null) && ((ImportBooking.Category.ID > 0) || (ImportBooking.Category.ID == NoCategoryId)))
                                    {
                                        // Buchung in die Datenbank eintragen
                                        if (dal.Booking.Insert(Convert.ToByte(ImportBooking.Date.Month), ImportBooking))
                                        {
                                            // Sollen Gegenbuchungen mit eingetragen werden?
                                            if (ImportBooking.IsOffsetBooking && (ImportBooking.OffsetBankAccount != null))
                                            {
                                                // The offset booking copies the imported entry,
                                                // swaps account and offset account, flips revenue
                                                // and expenditure, and links back through the
                                                // imported entry's ID. It is only created when the
                                                // entry is marked as an offset booking and has an
                                                // offset account.
                                                Booking OffsetBooking = new Booking(ImportBooking);

                                                OffsetBooking.OffsetBookingID = ImportBooking.ID;
                                                OffsetBooking.BankAccount = ImportBooking.OffsetBankAccount;
                                                OffsetBooking.OffsetBankAccount = ImportBooking.BankAccount;
                                                OffsetBooking.Kind = ImportBooking.Kind == Finanzmanager.Model.Booking.Expenditure ? Finanzmanager.Model.Booking.Revenue : Finanzmanager.Model.Booking.Expenditure;

                                                dal.Booking.Insert(Convert.ToByte(OffsetBooking.Date.Month), OffsetBooking);
                                            }

                                            // Unchecked and marked as imported, so a second import
                                            // run skips this entry.
                                            ImportBooking.ImportMe = false;
                                            ImportBooking.IsImported = true;

                                            this.OnPropertyChanged("ImportBookings");

                                            // Continues with the next entry so the missing-data
                                            // checks below only run for entries that were not
                                            // written.
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        NoCategory = true;
                                    }
                                }

                                // Reached by entries that were not written, including failed
                                // inserts. Only a missing date or a missing category raises a
                                // warning flag.
                                if (ImportBooking.Date.ToShortDateString() == DateTime.MinValue.ToShortDateString())
                                    NoDate = true;

                                if (ImportBooking.Category == null)
                                    NoCategory = true;
                            }
                        }
                    }
                    catch (Exception er)
                    {
                        // Caught inside the task so the finally block can still close the busy
                        // window. Otherwise ShowDialog below would keep blocking.
                        App.GlobalExceptionHandler(
                                  Common.CreateNewException("Function [ImportBookingsIntoDatabase] - async task", er),
                                  true);
                    }
                    finally
                    {
                        // The window was created on the UI thread, so it has to be closed through
                        // the dispatcher.
                        Application.Current.Dispatcher.Invoke(CloseBusyIndicator);
                    }
                }).ContinueWith(o =>
                {
                    // Each warning appears at most once per import, no matter how many entries
                    // were affected.
                    if (NoCategory)
                        App.ShowMsgBox(this.lng.GetValue("ImportFile", "NoCategorySet", "Für mindestens einen zu importierenden Eintrag wurde keine Kategorie festgelegt!"),
                        MessageBoxButton.OK,
                      MessageBoxImage.Exclamation);

                    if (NoDate)
                        App.ShowMsgBox(this.lng.GetValue("ImportFile", "NoValidDate", "Für mindestens einen zu importierenden Eintrag wurde kein gültiges Datum festgelegt!"),
                         MessageBoxButton.OK,
                         MessageBoxImage.Exclamation);

                    // Reloads all program content on another task after the import, so the new
                    // bookings show up elsewhere.
                    Task.Factory.StartNew(ReadAsync);
                });

                // ShowDialog blocks here until the task's finally block closes the window. The
                // task was started before this call so the loop runs while the window is shown.
                frmBusyIndicator.ShowDialog();
            }
            catch (Exception er)
            {
                // Only covers failures while setting up. Errors inside the task are handled there.
                frmBusyIndicator.Close();

                App.ShowMsgBox(er.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);

                App.GlobalExceptionHandler(
                          Common.CreateNewException("Function [ImportBookingsIntoDatabase]", er),
                          true);
            }
        }

        /// <summary>
        /// Edits a copy of the entry as a Booking, so cancelling leaves the grid row untouched.
        /// Only confirming with Ok writes the changes back and marks the entry for import again.
        /// Returns false only when an exception occurred.
        /// </summary>
        private bool EditItem(Finanzmanager.Model.ImportBooking ImportBooking)
        {
            try
            {
                // The dialog is resolved with an empty name, and its title is made read-only.
                var EditBookingWindow = this.IUContainer.Resolve<EditBooking>(new ResolverOverride[] { new ParameterOverride("name", "") });
                EditBookingWindow.IsTitleEnabled = false;

                EditBookingWindow.Booking = new Model.Booking(ImportBooking);

                // Only the accounts of the entry's user are offered. An entry without a user gets
                // an empty account list.
                EditBookingWindow.BankAccounts = this.AllBankAccounts.FindAll(lBankAccount => ImportBooking.User != null ? lBankAccount.User.ID.Equals(ImportBooking.User.ID) : false);

                this.IUContainer.Resolve<WindowController>().ShowDialog(EditBookingWindow, null);

                if (EditBookingWindow.DialogResult == Enums.WindowResults.Ok)
                {
                    ImportBooking.RefreshObject(EditBookingWindow.Booking);
                    ImportBooking.ImportMe = true;
                }

                this.OnPropertyChanged("ImportBookings");

                return true;
            }
            catch (Exception er)
            {
                App.ShowMsgBox(er.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);

                App.GlobalExceptionHandler(
                          Common.CreateNewException("Function [EditItem] Class [ImportFile]", er),
                          true);
                return false;
            }
        }
        #endregion


        #region Background worker

        /// <summary>
        /// Runs on the worker thread. Each entry goes through the same steps in parallel: user and
        /// display lists, bank account, import rules, category, removal of unsaved categories when
        /// creation is off, and duplicate check. e.Result is filled in advance, so
        /// RunWorkerCompleted receives the entries collected so far even if an exception stops the
        /// run.
        /// </summary>
        private void _BGW_ProcessBookings_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                System.Diagnostics.Stopwatch watch = new System.Diagnostics.Stopwatch();
                watch.Start();

                // Verhindern, dass der Button zum Kategorien anlegen betätigt wird, wenn der Background-Thread noch läuft.
                this.CanExecuteBtn = false;

                // Das Result mit einer leeren Liste vorbelegen
                e.Result = new List<ImportBooking>();

                // Die übergebenen Parameter in eine Liste casten
                var Parameters = (List<object>)e.Argument;

                var AllBookings = (List<Booking>)Parameters[1];
                var AllBankaccounts = (List<BankAccount>)Parameters[2];

                var ImportBookings = (List<ImportBooking>)Parameters[0];

                // Categories planned by an earlier read are discarded, so only categories from
                // this file can be created by the next import.
                this.CategoriesToCreate = new List<Category>();

                // Rules einlesen
                var Rules = new Import.Rule.ViewModel.MainWindow(ProgramInfo.CurrentUser.ID).Rules.ToList();

                // Buchungen in der Textdatei durchlaufen und mögliche Kategorien finden
                Parallel.ForEach(ImportBookings, lImportBooking =>
                {
                    // HasMatchingRuleCategory means a rule supplied a category, which skips the
                    // category search. HasMatchingCategory means the file already supplied a
                    // category, which makes the duplicate check compare categories.
                    bool HasMatchingRuleCategory = false;
                    bool HasMatchingCategory = false;

                    // CategoryBase Listen setzen
                    lImportBooking.TranslatedKinds = ProgramInfo.TranslatedBookingKinds;
                    lImportBooking.BookingColors = ProgramSetting.BookingColors;
                    // Every parsed entry belongs to the current user, until a rule assigns another
                    // user.
                    lImportBooking.User = ProgramInfo.CurrentUser;

                    // Konto und Gegenkonto setzen
                    lImportBooking = this.TrySetBankaccount(lImportBooking, AllBankaccounts);

                    // Rules are tried in their stored order. Because CanApplyRuleDataField refuses
                    // fields that an earlier applied rule already defined, the first rule wins per
                    // field. For example, if rule A sets category 5 and rule B category 7, the
                    // entry keeps 5.
                    if (this.ApplyImportRules)
                    {
                        // Import Regeln anwenden
                        foreach (Rule Rule in Rules)
                        {
                            // Sollte eine [Rule] erfolgreich angewendet worden sein, soll die entsprechende [Kategorie] nicht überschrieben werden
                            if (Rule.IsMatch(lImportBooking))
                            {
                                // A rule is only recorded as applied if it changed at least one
                                // field. This record is what CanApplyRuleDataField checks for
                                // later rules.
                                if (this.ApplyRuleDataFields(Rule, lImportBooking))
                                {
                                    ((List<object>)lImportBooking.AppliedImportRules).Add(Rule);

                                    // Based on the rule's definition, not on whether the category
                                    // was found and assigned, so a rule with an unknown category
                                    // ID still suppresses the category search.
                                    if (Rule.DataFields.Category > 0)
                                    {
                                        HasMatchingRuleCategory = true;
                                    }
                                }
                            }
                        }

                        // Replaces the collection with a copy of the applied rules.
                        lImportBooking.AppliedImportRules = ((List<object>)lImportBooking.AppliedImportRules).ToList();
                    }

                    // Without a category from a rule, the file's category name is resolved, or the
                    // similarity search runs if it is enabled and the file named none.
                    if (!HasMatchingRuleCategory)
                    {
                        if (lImportBooking.Category != null)
                        {
                            HasMatchingCategory = true;
                        }

                        lImportBooking = this.TrySetCategory(lImportBooking, AllBookings);
                    }

                    // Same rule as at import time: with creation disabled, a category without a
                    // stored ID is removed.
                    if ((lImportBooking.Category != null) && (lImportBooking.Category.ID <= 0) && !this.CreateNotExistingCategories)
                    {
                        lImportBooking.Category = null;
                    }

                    // Buchung als vorhanden boolen
                    lImportBooking.IsAlreadyImported = this.IsAlreadyImported(lImportBooking, AllBookings, HasMatchingRuleCategory || HasMatchingCategory);

                    // Entries found among the stored bookings stay visible in the grid but are
                    // unchecked, so they are not imported twice by default.
                    if (lImportBooking.IsAlreadyImported)
                        lImportBooking.ImportMe = false;

                    // Importierte Buchungen hinzufügen
                    lock (e)
                    {
                        ((List<ImportBooking>)e.Result).Add(lImportBooking);
                    }

                    // The percentage is not used. The handler counts calls instead, raising
                    // PBValue by one per entry.
                    this._BGW_ProcessBookings.ReportProgress(0);
                });


                // Hides the popup from the worker thread as soon as the parallel loop ends.
                // RunWorkerCompleted hides it again.
                this.ShowProgressPopup = false;

                watch.Stop();
            }
            catch (Exception er)
            {
                App.GlobalExceptionHandler(er, true);
            }
        }

        /// <summary>
        /// Counts one processed entry per progress event. PBValue is reset to 0 in OpenAndReadFile
        /// before each run.
        /// </summary>
        private void BGW_ProcessBookings_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            this.PBValue++;
        }

        /// <summary>
        /// Re-enables the commands and publishes the result list, which replaces the list the grid
        /// shows.
        /// </summary>
        private void BGW_ProcessBookings_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            this.CanExecuteBtn = true;
            this.ShowProgressPopup = false;
            this.ImportBookings = (List<ImportBooking>)e.Result;
        }

        #endregion

        #region Vergleichs-Funktionen

        /// <summary>
        /// Looks for a stored booking with the same day, the exact same amount and purpose, equal
        /// account and offset account IDs and, when ConsiderCategoryField is set, the same full
        /// category name. Stored bookings are checked from the highest ID down. For example, a
        /// stored booking on the 12th for -50.00 with the same purpose and account 3 marks an equal
        /// import entry as already imported.
        /// </summary>
        private bool IsAlreadyImported(ImportBooking ImportBooking, List<Booking> Bookings, bool ConsiderCategoryField)
        {
            try
            {
                // An entry without a category is never treated as imported. With an empty booking
                // list the loop does not run and the result is false as well.
                foreach (Booking lBooking in Bookings.OrderByDescending(lBooking => lBooking.ID))
                {
                    // Wird keine Kategorie in der zu importierenden Datei gefunden, soll die [ImportBooking] nicht als importiert gelten
                    if (ImportBooking.Category == null)
                        return false;

                    // Kategorie in vorhandener [Booking] ist also gesetzt
                    if ((lBooking.Category != null) && (lBooking.Category.ID > 0))
                    {
                        // Nur wenn die Kategorie der Vorhandenen Buchung und der neu einzulesenen Buchung als identisch angesehen werden, kann die zu ladene Buchung als bereits importiert angesehen werden,
                        if (!ConsiderCategoryField || lBooking.Category.FullName.Equals(ImportBooking.Category.FullName))
                        {
                            // Only stored bookings with a stored category (ID > 0) can match.
                            // Dates are compared by their date part only, so the time of day does
                            // not matter.
                            if ((lBooking.Date != null) && (ImportBooking.Date != null) && (lBooking.Date.Date.Equals(ImportBooking.Date.Date)))
                            {
                                if (lBooking.Amount.Equals(ImportBooking.Amount) && lBooking.Purpose.Equals(ImportBooking.Purpose))
                                {
                                    // If either side has an account, both IDs must be equal. When
                                    // only one side has an account, reading the other ID throws
                                    // and the catch returns false for the whole check.
                                    if ((lBooking.BankAccount != null) || (ImportBooking.BankAccount != null))
                                    {
                                        if (!lBooking.BankAccount.ID.Equals(ImportBooking.BankAccount.ID))
                                            continue;
                                    }

                                    if ((lBooking.OffsetBankAccount != null) || (ImportBooking.OffsetBankAccount != null))
                                    {
                                        if (!lBooking.OffsetBankAccount.ID.Equals(ImportBooking.OffsetBankAccount.ID))
                                            continue;
                                    }

                                    return true;
                                }
                            }
                        }
                    }
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The parser only provides an account name. It is replaced by the stored account with the
        /// same name (case-insensitive) when that account has a positive ID. Without a name, or
        /// without a match, the parsed object stays as it is.
        /// </summary>
        private ImportBooking TrySetBankaccount(ImportBooking ImportBooking, List<BankAccount> BankAccounts)
        {
            try
            {
                if ((ImportBooking.BankAccount == null) || (string.IsNullOrEmpty(ImportBooking.BankAccount.Name)))
                {
                    return ImportBooking;
                }

                var BankAccount = BankAccounts.Find(lBankAccount => lBankAccount.Name.ToUpper() == ImportBooking.BankAccount.Name.ToUpper());

                if ((BankAccount != null) && (BankAccount.ID > 0))
                {
                    ImportBooking.BankAccount = BankAccount;
                }
            }
            catch (Exception er)
            {
                App.GlobalExceptionHandler(
                                 Common.CreateNewException("Function [TrySetBankaccount] Class [ImportFile]", er),
                                 true);
            }
            return ImportBooking;
        }

        /// <summary>
        /// Picks the category strategy. If the file named a category, it is resolved by name. If
        /// not, the similarity search over the stored bookings runs only when
        /// StopTryingToFindCategory is false. Otherwise the entry is returned unchanged.
        /// </summary>
        private ImportBooking TrySetCategory(ImportBooking ImportBooking, List<Booking> UserContent)
        {
            try
            {
                // Prüfen ob eine Kategorie schon aufgrund einer Bezeichnung in der Buchung gefunden wurde
                if ((ImportBooking.Category == null) || (string.IsNullOrEmpty(ImportBooking.Category.Name)))
                {
                    if (!this.StopTryingToFindCategory)
                    {
                        // Versuchen eine Kategorie in der bestehenden Buchugnsliste zu finden
                        return this.SetCategory(ImportBooking, UserContent);
                    }
                }
                else
                {
                    // Bei Finden einer passenden Kategorie versuchen diese zu setzen
                    return this.SetCategory(ImportBooking);
                }
            }
            catch (Exception er)
            {
                App.GlobalExceptionHandler(
                                 Common.CreateNewException("Function [TryFindCategory] Class [ImportFile]", er),
                                 true);
            }
            return ImportBooking;
        }

        /// <summary>
        /// Resolves a category name of the form "Main|Sub" or a single name against the stored
        /// categories, then against the planned ones, and plans new categories if creation is
        /// enabled. The whole step holds the lock on CategoriesToCreate, so parallel entries with
        /// the same name reuse one planned object instead of planning duplicates.
        /// </summary>
        private ImportBooking SetCategory(ImportBooking ImportBooking)
        {
            try
            {
                lock (this.CategoriesToCreate)
                {
                    // Kategorie suche anhand des Namen in [ImportBooking.Category]
                    var Category = this.GetCategory(ImportBooking.Category.Name, ProgramInfo.Categories);

                    // Sollte die Kategorie soeben angelegt worden sein, so ist sie noch nicht in [ProgramInfo.Categories] vorhanden
                    if (Category == null)
                        Category = this.GetCategory(ImportBooking.Category.Name, this.CategoriesToCreate);

                    // Wird die Kategorie nicht gefunden, soll diese angelegt werden
                    #region Kategorie anlegen, neu
                    if ((Category == null) && this.CreateNotExistingCategories)
                    {
                        // Example "Auto|Benzin": if neither part exists, Auto and Benzin (with
                        // Auto as parent) are planned and the entry gets Benzin. If only Auto
                        // exists as a top-level category, a new Benzin is planned under it. If
                        // only Benzin exists as a top-level category, a new Auto is planned with
                        // Benzin as its parent.
                        var CategoryNameParts = ImportBooking.Category.Name.Split('|').ToList();

                        // Die erste Kategorie muss nicht de Hierarchieebene der Hauptkategorie (z.B. Auto --> Benzin) entsprechen!
                        // Es ist ebenso denkbar, dass der Benutzer nur Unterkategorien haben möchte (z.B. Benzin)
                        var FirstCategory = this.GetCategory(CategoryNameParts[0], ProgramInfo.Categories);
                        var SecondCategory = CategoryNameParts.Count > 1 ? this.GetCategory(CategoryNameParts[1], ProgramInfo.Categories) : null;

                        if (FirstCategory == null)
                        {
                            // Sollte die Kategorie soeben angelegt worden sein, so ist sie noch nicht in [ProgramInfo.Categories] vorhanden
                            FirstCategory = this.GetCategory(CategoryNameParts[0], this.CategoriesToCreate);
                        }

                        if (SecondCategory == null)
                        {
                            // Sollte die Kategorie soeben angelegt worden sein, so ist sie noch nicht in [ProgramInfo.Categories] vorhanden
                            SecondCategory = CategoryNameParts.Count > 1 ? this.GetCategory(CategoryNameParts[1], this.CategoriesToCreate) : null;
                        }

                        #region Kategorie(n) anlegen und verlinken
                        // Only the part that exists as a top-level category (no parent) can become
                        // the parent of the newly planned part.
                        if ((FirstCategory == null) && (SecondCategory != null) && (SecondCategory.Parent == null))
                        {
                            this.CategoriesToCreate.Add(new Category() { Name = CategoryNameParts[0], Parent = SecondCategory });
                            ImportBooking.Category = this.CategoriesToCreate.Last();
                        }
                        else if ((SecondCategory == null) && (FirstCategory != null) && (FirstCategory.Parent == null))
                        {
                            this.CategoriesToCreate.Add(new Category() { Name = CategoryNameParts[1], Parent = FirstCategory });
                            ImportBooking.Category = this.CategoriesToCreate.Last();
                        }
                        // kein Referenztupel --> erstellen
                        else if ((FirstCategory == null) && (SecondCategory == null))
                        {
                            // The first part is planned as a top-level category, and a second part
                            // becomes its child. The entry receives the last planned object, which
                            // is the deepest level.
                            this.CategoriesToCreate.Add(new Category() { Name = CategoryNameParts[0] });

                            if (CategoryNameParts.Count > 1)
                            {
                                this.CategoriesToCreate.Add(new Category() { Name = CategoryNameParts[1], Parent = this.CategoriesToCreate.Last() });
                            }

                            ImportBooking.Category = this.CategoriesToCreate.Last();
                        }
                        else
                        {
                            // Both parts exist already, or the found part has a parent itself, so
                            // no hierarchy can be built and the entry ends up without a category.
                            ImportBooking.Category = null;
                        }
                        #endregion
                    }
                    else if (Category != null)
                    {
                        // An existing or already planned category replaces the name-only object
                        // read from the file.
                        ImportBooking.Category = Category;
                    }
                    #endregion
                }
            }
            catch (Exception er)
            {
                // [More than one category found]-Exception finden. Hierbei soll einfach keine Kategorie gesetzt werden!
                if ((string)er.Message == "#MoreThanOneCategoryFound#")
                {
                    // An ambiguous name is not treated as an error; the entry simply gets no
                    // category. Any other exception goes to the global handler, and the entry
                    // keeps its current category.
                    ImportBooking.Category = null;
                }
                else
                {
                    App.GlobalExceptionHandler(er, true);
                }
            }
            return ImportBooking;
        }

        /// <summary>
        /// Finds the single category that fits a name of the form "A" or "A|B" (case-insensitive).
        /// More than one hit throws the marker exception that SetCategory catches, and no hit
        /// returns null.
        /// </summary>
        private Category GetCategory(string Name, List<Category> Source)
        {
            if (string.IsNullOrWhiteSpace(Name)) return null;
            if (Source == null) return null;

            // With "A|B", a category named B matches when its parent is named A, or when A is
            // blank. A category named A matches when its parent is named B, or when B is blank;
            // this is the same order the creation in SetCategory uses. With a single part, every
            // category of that name matches, whatever its parent.
            var Parts = Name.Split('|').ToList();

            // Workaround: Die Unterkategorie kann brutalerweise die gleiche Bezeichnung haben, wie eine Hauptkategorie
            // macht prinzipiell auch wenig Sinn, aber let's go
            var MatchingItems = Source.FindAll(lCategory =>
            {
                // Hauptkategorie
                if (!string.Equals(Convert.ToString(lCategory.Name), Parts[0], StringComparison.InvariantCultureIgnoreCase))
                {
                    // Unterkategorie
                    return Parts.Count > 1 ? (string.Equals(lCategory.Name, Parts[1], StringComparison.InvariantCultureIgnoreCase)
                                && (!string.IsNullOrWhiteSpace(Parts[0]) ? ((lCategory.Parent != null) && (string.Equals(lCategory.Parent.Name, Parts[0], StringComparison.InvariantCultureIgnoreCase))) : true)) : false;
                }
                // Hauptkategorie
                else if (Parts.Count != 1)
                {
                    return !string.IsNullOrWhiteSpace(Parts[1]) ? ((lCategory.Parent != null) && (string.Equals(lCategory.Parent.Name, Parts[1], StringComparison.InvariantCultureIgnoreCase))) : true;
                }

                return true;
            });

            if (MatchingItems.Count > 1)
            {
                throw new Exception("#MoreThanOneCategoryFound#");
            }
            else if (MatchingItems.Count == 0)
            {
                return null;
            }

            return MatchingItems.Last();
        }

        /// <summary>
        /// Scores how similar two values are, weighted by Multiplikator. An equal text scores
        /// PointsTextMatch, two parsable dates score per equal part, and anything else is compared
        /// word by word. A null value throws inside the try and scores 0.
        /// </summary>
        double CompareSection(string Text, string MatchValue, double Multiplikator)
        {
            try
            {
                // Wenn beide Werte identisch sind, ist eine höhere Anzahl an Punkten für eine Übereinstimmung vorgesehen
                if (Text.ToUpper() == MatchValue.ToUpper())
                {
                    // Two empty strings compare equal but do not take this branch, so they fall
                    // through to the comparisons below.
                    if (!string.IsNullOrEmpty(Text) || !string.IsNullOrEmpty(MatchValue))
                        return PointsTextMatch * Multiplikator;
                }

                // Prüfen ob es sich bei dem zu vergleichnden Wert um ein Datums Format handelt
                if (Finanzmanager.Utilities.Common.IsDate(MatchValue) && Finanzmanager.Utilities.Common.IsDate(Text))
                {
                    // Example: the same day and month in different years give 0.4 + 0.4 = 0.8,
                    // times the weight.
                    DateTime _DateMatchValue = DateTime.Parse(MatchValue);
                    DateTime _DateText = DateTime.Parse(Text);

                    double PointsCounter = 0;

                    if (_DateMatchValue.Day == _DateText.Day)
                        PointsCounter += PointsDayMatch;

                    if (_DateMatchValue.Month == _DateText.Month)
                        PointsCounter += PointsMonthMatch;

                    if (_DateMatchValue.Year == _DateText.Year)
                        PointsCounter += PointsYearMatch;

                    return PointsCounter * Multiplikator;
                }

                long TextCount = 0;
                long MatchValueCount = 0;

                TextCount = Text.Trim().Length;
                MatchValueCount = MatchValue.Trim().Length;

                double PointsReturn = 0;

                foreach (string lItemMatch in MatchValue.Split(new char[] { ' ' }))
                {
                    foreach (string lItemText in Text.Split(new char[] { ' ' }))
                    {
                        // Leere Einträge ausschließen
                        if (string.IsNullOrWhiteSpace(lItemText.Trim()) || string.IsNullOrWhiteSpace(lItemMatch.Trim()))
                            continue;

                        if (lItemMatch.ToUpper() == lItemText.ToUpper())
                        {
                            // Both counts are long, so the percentage is an integer division: Text
                            // "Miete Januar" (12) and MatchValue "Miete" (5) give 500 / 12 = 41.
                            // 12 / 5 is also integer division and gives 2, so the word score is 2
                            // / 41 ≈ 0.049, times the weight.
                            double Percentage = (MatchValueCount * 100) / TextCount;
                            // Each matching word pair overwrites PointsReturn instead of adding to
                            // it, so only the last match in the loop order counts.
                            PointsReturn = PointsWordMatch * ((TextCount / MatchValueCount) / Percentage);
                        }
                        else if (lItemText.Trim().ToUpper().IndexOf(lItemMatch.Trim().ToUpper(), StringComparison.Ordinal) >= 0)
                        {
                            double Percentage = (MatchValueCount * 100) / TextCount;
                            // Here the length ratio is a double division. Example: "Miet" (4)
                            // inside "Mietzahlung" (11) gives percentage 400 / 11 = 36, and 0.4 ×
                            // 2.75 / 36 ≈ 0.031.
                            PointsReturn = PointsWordInStr * ((double)TextCount / (double)MatchValueCount) / Percentage;
                        }
                    }
                }

                if (PointsReturn > 0)
                {
                    return PointsReturn * Multiplikator;
                }

                return 0;
            }
            catch (Exception)
            {
                return 0;
            }
        }


        /// <summary>
        /// Scores the top-level categories and their direct children by comparing the entry with
        /// every stored booking of that category, then picks the category with the highest total of
        /// at least PointsTextMatch. Totals add up across bookings, so three stored bookings with
        /// the same amount give 3 × 10 × 0.4 = 12 and pass the threshold.
        /// </summary>
        private ImportBooking SetCategory(ImportBooking ImportBooking, List<Booking> UserContent)
        {
            Dictionary<int, double> FoundCategories = new Dictionary<int, double>();

            // Dictionary mit möglichen Kategorien erstellen
            ProgramInfo.HierarchicalCategories.ToList().ForEach(lCategory =>
            {
                // Only the top two levels of the hierarchy get a score slot. Stored bookings in
                // deeper categories are skipped by the ContainsKey check below.
                FoundCategories.Add(lCategory.ID, 0);
                lCategory.Children.ForEach(Child => FoundCategories.Add(Child.ID, 0));

            });

            // Runs in parallel over the stored bookings. Each booking's points are added under a
            // lock, and any exception only drops that booking's contribution.
            Parallel.ForEach(UserContent, Booking =>
            {
                try
                {
                    if ((Booking.Category == null) || (Booking.Category.ID <= 0))
                        return;

                    if (!FoundCategories.ContainsKey(Booking.Category.ID))
                        return;

                    // Verwendungszweck vergleichen
                    double Points = this.CompareSection(Booking.Purpose, ImportBooking.Purpose, PointsMultiVer);

                    // Betrag vergleichen
                    Points += this.CompareSection(Booking.Amount.ToString(), ImportBooking.Amount.ToString(), PointsMultiBet);

                    // Notiz vergleichen
                    Points += this.CompareSection(Booking.Notice, ImportBooking.Notice, PointsMultiNot);

                    // Datum vergleichen
                    Points += this.CompareSection(Booking.Date.ToString(), ImportBooking.Date.ToString(), PointsMultiNot);

                    // The += on the shared dictionary has to be locked, because several threads
                    // may add to the same category at once.
                    lock (FoundCategories)
                    {
                        FoundCategories[Booking.Category.ID] += Points;
                    }
                }
                catch { }
            });

            if (FoundCategories.Count > 0)
            {
                // Kategorie mit der größten Anzahl an Übereinstimmungen finden
                double Max = 0;
                int TopCategoryID = 0;

                FoundCategories.ToList().ForEach(x =>
                {
                    // The comparison is strict, so on equal totals the category reached first
                    // keeps the lead. A total below 10 never wins, so word matches alone rarely
                    // select a category.
                    if ((Max < x.Value) && (x.Value >= PointsTextMatch))
                    {
                        TopCategoryID = x.Key;
                        Max = x.Value;
                    }
                });

                // Without a winner the entry keeps its current category, which is none when this
                // method is reached from TrySetCategory.
                if (TopCategoryID > 0)
                {
                    ImportBooking.Category = Common.FindCategory(TopCategoryID, ProgramInfo.HierarchicalCategories);
                }
            }

            return ImportBooking;
        }

        #endregion

        #region Values changed from external sources

        /// <summary>
        /// The attached command passes the row's item. Anything that is not an import entry is
        /// ignored.
        /// </summary>
        private void RowDoubleClick(object sender)
        {
            if ((sender == null) || (!(sender is ImportBooking)))
                return;

            this.EditItem((ImportBooking)sender);
        }


        /// <summary>
        /// Wendet die Daten einer Rule auf eine Buchung an
        /// </summary>
        private bool ApplyRuleDataFields(Rule Rule, ImportBooking Booking)
        {
            // Copies the fields a matched rule defines onto the entry. A field is only set if the
            // rule defines it, no earlier applied rule of this entry defined it, and the
            // referenced object exists. Returns true when at least one field changed.
            if ((Rule == null) || (Rule.DataFields == null))
                return false;

            // Wird diese Variable auf true gesetzt, soll die Rule zu den angwendete Rules hinzugefügt werden! 
            bool HasAppliedRule = false;

            // BankAccount setzen
            if ((Rule.DataFields.BankAccount > 0) && this.CanApplyRuleDataField("BankAccount", Booking))
            {
                // Account IDs are looked up in the cached account list. An ID that is not there
                // leaves the field unchanged and does not count as applied.
                var BankAccount = this.AllBankAccounts.Find(lItem => lItem.ID.Equals(Rule.DataFields.BankAccount));
                if (BankAccount != null)
                {
                    Booking.BankAccount = BankAccount;
                    HasAppliedRule = true;
                }
            }

            // OffsetBankAccount setzen
            if ((Rule.DataFields.OffsetBankAccount > 0) && this.CanApplyRuleDataField("OffsetBankAccount", Booking))
            {
                var OffsetBankAccount = this.AllBankAccounts.Find(lItem => lItem.ID.Equals(Rule.DataFields.OffsetBankAccount));
                if (OffsetBankAccount != null)
                {
                    Booking.OffsetBankAccount = OffsetBankAccount;
                    HasAppliedRule = true;
                }
            }

            // Category setzen
            if ((Rule.DataFields.Category > 0) && this.CanApplyRuleDataField("Category", Booking))
            {
                // The category comes from the stored categories only, so a rule can never point to
                // a planned category.
                var Category = ProgramInfo.Categories.Find(lItem => lItem.ID.Equals(Rule.DataFields.Category));
                if (Category != null)
                {
                    Booking.Category = Category;
                    HasAppliedRule = true;
                }
            }

            // User setzen
            if ((Rule.DataFields.User > 0) && this.CanApplyRuleDataField("User", Booking))
            {
                var User = ProgramInfo.ProgramUser.Find(lItem => lItem.ID.Equals(Rule.DataFields.User));
                if (User != null)
                {
                    Booking.User = User;
                    HasAppliedRule = true;
                }
            }

            // Einnahme / Ausgabe setzen
            if (!string.IsNullOrEmpty(Rule.DataFields.Kind) && this.CanApplyRuleDataField("Kind", Booking))
            {
                // Only the two known kind values are accepted. Any other text leaves Kind
                // unchanged.
                if (Rule.DataFields.Kind.Equals(Finanzmanager.Model.Booking.Revenue))
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Revenue;
                    HasAppliedRule = true;
                }

                if (Rule.DataFields.Kind.Equals(Finanzmanager.Model.Booking.Expenditure))
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Expenditure;
                    HasAppliedRule = true;
                }
            }

            // Tags hinzufügen
            if ((Rule.DataFields.Tags != null) && this.CanApplyRuleDataField("Tags", Booking))
            {
                // Tags are compared case-insensitively, so a rule tag that already exists in
                // another case is not added again. Each tag that is added counts as a change.
                foreach (string Tag in Rule.DataFields.Tags)
                {
                    bool ShouldAddTag = true;

                    foreach (Tag jTag in Booking.Tags)
                    {
                        if (jTag.Name.ToLower().Equals(Tag.ToLower()))
                        {
                            ShouldAddTag = false;
                        }
                    }

                    if (ShouldAddTag)
                    {
                        Booking.Tags.Add(new Tag() { Name = Tag });

                        HasAppliedRule = true;
                    }
                }
            }

            // Set for every rule passed in, whether or not it changed a field, and it does not
            // count as a change. The last matched rule therefore decides this flag.
            Booking.IsOffsetBooking = Rule.DataFields.IsOffsetBooking;

            return HasAppliedRule;
        }
        #region Methode soll verhindern, dass eine Regel auf bereits zugeordnete Werte zugreift
        /// <summary>
        /// Prüft, ob bereits eine auf die Buchung angewendete Regel das übergebene Feld gesetzt hat.
        /// </summary>
        /// <param name="FieldName">Name des zu prüfenden Feldes</param>
        /// <param name="Booking">Buchung mit den bereits angewendeten Regeln</param>
        /// <returns>true, wenn das Feld noch von keiner angewendeten Regel gesetzt wurde</returns>
        private bool CanApplyRuleDataField(string FieldName, ImportBooking Booking)
        {
            // Liegen keine Regeln vor, soll true zurückgegeben werden!
            if (((List<object>)Booking.AppliedImportRules == null) || (((List<object>)Booking.AppliedImportRules).Count <= 0))
                return true;

            // Prüfen, ob eine angewegendete [Finanzmanager.Import.Rule.Model.Rule] bereits auf das übergebene Feld zugegriffen hat
            foreach (Rule lRule in ((List<object>)Booking.AppliedImportRules).FindAll(lObject => lObject.GetType().Equals(typeof(Rule))))
            {
                // Only entries whose runtime type is exactly Rule are examined. An earlier rule
                // blocks the field when it defines a value for it, even if that value could not be
                // applied.
                if ((lRule != null) && (lRule.DataFields != null))
                {
                    // The field names must match the strings ApplyRuleDataFields passes. An
                    // unknown name matches no case and ends up returning true.
                    switch (FieldName)
                    {
                        case "BankAccount":
                            if (lRule.DataFields.BankAccount > 0)
                                return false;
                            break;
                        case "OffsetBankAccount":
                            if (lRule.DataFields.OffsetBankAccount > 0)
                                return false;
                            break;
                        case "Category":
                            if (lRule.DataFields.Category > 0)
                                return false;
                            break;
                        case "User":
                            if (lRule.DataFields.User > 0)
                                return false;
                            break;
                        case "Kind":
                            if (!string.IsNullOrEmpty(lRule.DataFields.Kind))
                                return false;
                            break;
                        case "Tags":
                            if ((lRule.DataFields.Tags != null) && (lRule.DataFields.Tags.Count > 0))
                                return false;
                            break;
                    }
                }
            }
            // No applied rule defined the field, so the caller may set it.
            return true;
        }
        #endregion

        #region Werte greife für die DataGrids setzen
        /// <summary>
        /// Sets one category or one bank account on all rows selected in the grid. Items that are
        /// not import entries are skipped, and a null list or value changes nothing.
        /// </summary>
        public void ChangeMultipleBookings(List<object> Bookings, object Value)
        {
            if ((Bookings != null) && (Value != null))
            {
                foreach (object Item in Bookings)
                {
                    if (Item is ImportBooking)
                    {
                        ImportBooking Booking = (ImportBooking)Item;

                        // The exact runtime type is compared, so a value whose type derives from
                        // Category or BankAccount is ignored.
                        if (Value.GetType() == typeof(Category))
                        {
                            Booking.Category = (Category)Value;
                        }
                        else if (Value.GetType() == typeof(BankAccount))
                        {
                            Booking.BankAccount = (BankAccount)Value;
                        }
                    }
                }
            }
        }
        #endregion

        #endregion
    }
}
