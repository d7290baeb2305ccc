/*
 * Backs the dialog for entering or changing a booking. The constructor builds a new booking and
 * the command table. Most properties are wrappers with no backing field: they read and write the
 * booking's own members and raise change notifications for whatever depends on them. Choosing a
 * template or an autocomplete suggestion copies fields into the booking through TakeOver. BtnSave
 * is enabled through CanSave; on save it sets DialogResult to Ok, raises CloseViewWithSave and
 * only then sets CloseView.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    /// <summary>
    /// View model of the dialog that creates or edits a booking or a booking template. It edits the
    /// booking it is handed; saving is signalled through CloseViewWithSave, and the caller writes.
    /// </summary>
    public class EditBooking : ViewModelBase
    {
        #region enums
        /// <summary>
        /// Field that gets the focus when the view is shown
        /// </summary>
        public enum FocusedElement
        {
            Amount,
            Purpose,
            TitleBox
        }
        #endregion
        #region fields
        /// <summary>
        /// Several wrappers dereference Booking without a null check, so a booking must be assigned
        /// while the view reads them; the constructor assigns one.
        /// </summary>
        private Booking _Booking;
        /// <summary>
        /// A null value makes the BankAccounts getter fall back to ProgramInfo.BankAccounts.
        /// </summary>
        private List<BankAccount> _BankAccounts;
        /// <summary>
        /// Only the last choice is kept; the fields it copied stay in the booking after the
        /// selection changes.
        /// </summary>
        private BookingTemplate _SelectedTemplate;
        private bool _UseAsTemplate;

        /// <summary>
        /// Cleared once the booking refers to a disabled bank account, so saving stays disabled.
        /// </summary>
        private bool _CanSave = true;
        #endregion
        #region events

        /// <summary>
        /// Raised only from BtnSave after Booking.IsValid passed, and before CloseView is set.
        /// </summary>
        public event EventHandler CloseViewWithSave;

        #endregion
        #region ctor

        /// <summary>
        /// Starts with a new booking of the current user on the default bank account, so a new
        /// entry can be made without assigning Booking first.
        /// </summary>
        public EditBooking(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Same default account as for a new recurring booking.
            var tmpBankAccount = ProgramInfo.BankAccounts.Find(lBankAccount => lBankAccount.IsDefault && lBankAccount.ID > 0);

            // A default account counts only with a positive ID; otherwise the selected account is
            // used if its ID is positive. If neither qualifies, BankAccount stays null.
            if (tmpBankAccount == null && ProgramInfo.SelectedBankAccount != null && ProgramInfo.SelectedBankAccount.ID > 0)
            {
                tmpBankAccount = ProgramInfo.SelectedBankAccount;
            }
            // Assigned through the property, so the disabled-account check and the notifications
            // run.
            Booking = new Booking(ProgramInfo.TranslatedBookingKinds)
            {
                User = ProgramInfo.CurrentUser,
                BankAccount = tmpBankAccount,
                Kind = Finanzmanager.Model.Booking.Expenditure
            };
            // Created after Booking is set, because BtnSave's CanExecute reads Booking.
            CreateCommands();
        }
        #endregion
        #region properties

        /// <summary>
        /// The booking being edited (a BookingTemplate while templates are edited).
        /// </summary>
        public Booking Booking
        {
            get => _Booking;
            set
            {
                _Booking = value;
                // Nothing in this class sets _CanSave back to true, so a later booking assigned to
                // the same instance stays unsavable.
                if (value != null && value.RefersToDisabledBankAccount)
                {
                    _CanSave = false;
                }
                // The wrappers below read straight from the booking, so each one is notified when
                // the booking is replaced.
                OnPropertyChanged(nameof(Booking));
                OnPropertyChanged(nameof(BookingTags));
                OnPropertyChanged(nameof(IsExpenditure));
                OnPropertyChanged(nameof(IsOffsetBooking));
                OnPropertyChanged(nameof(IsSplitBooking));
                OnPropertyChanged(nameof(Description));
            }
        }

        /// <summary>
        /// Bank accounts offered in the view; the caller may hand in the accounts of another user.
        /// </summary>
        public List<BankAccount> BankAccounts
        {
            // Assigning null restores the fallback to the global list.
            get => _BankAccounts ?? ProgramInfo.BankAccounts;
            set
            {
                _BankAccounts = value;
                OnPropertyChanged(nameof(BankAccounts));
            }
        }

        public List<Category> Categories => ProgramInfo.Categories;

        public List<BookingTemplate> Templates => ProgramInfo.BookingTemplates;

        public List<Booking> AutoCompleteBookings => ProgramInfo.AutoCompleteBookings;

        /// <summary>
        /// Result of the dialog: Ok after saving, Cancel otherwise.
        /// </summary>
        public WindowResults DialogResult { get; private set; } = WindowResults.Cancel;

        public FocusedElement InitialFocusedElementName { get; set; } = FocusedElement.Amount;

        public bool IsTitleEnabled { get; set; } = true;

        public bool IsOffsetBookingEnabled { get; set; } = true;

        public bool IsSaveAsTemplateEnabled { get; set; }

        public bool IsTemplateEditing { get; set; }

        /// <summary>
        /// Store the booking as a template too (read by the caller when saving).
        /// </summary>
        public bool UseAsTemplate
        {
            get => _UseAsTemplate;
            set
            {
                _UseAsTemplate = value;
                OnPropertyChanged(nameof(UseAsTemplate));
            }
        }

        /// <summary>
        /// Title of a template; empty for plain bookings.
        /// </summary>
        public string Description
        {
            // Only a BookingTemplate has a description; plain bookings always show an empty
            // string.
            get => Booking is BookingTemplate ? ((BookingTemplate)Booking).Description : string.Empty;
            set
            {
                // For a plain booking the value is dropped, but the notification still fires, so
                // the view reads back the empty string.
                if (Booking is BookingTemplate)
                {
                    ((BookingTemplate)Booking).Description = value;
                }
                OnPropertyChanged(nameof(Description));
            }
        }

        /// <summary>
        /// A chosen template fills the booking; amount and date stay.
        /// </summary>
        public BookingTemplate SelectedTemplate
        {
            get => _SelectedTemplate;
            set
            {
                _SelectedTemplate = value;
                // Null clears the selection without undoing the earlier take-over.
                if (value != null)
                {
                    TakeOver(value);
                }
                OnPropertyChanged(nameof(SelectedTemplate));
            }
        }

        public bool ShowSearchPanel
        {
            get => ProgramSetting.BookingTemplatesSearchPanelActive;
            set
            {
                // An unchanged value skips the XML write and the notification.
                if (value.Equals(ShowSearchPanel) == false)
                {
                    ProgramSetting.BookingTemplatesSearchPanelActive = value;
                    WriteValueToXml("Finanzmanager/Settings/BookingTemplates", "SearchPanel", value.ToString());
                    OnPropertyChanged(nameof(ShowSearchPanel));
                }
            }
        }

        /// <summary>
        /// Tags selectable in the view
        /// </summary>
        public List<object> TagSource
        {
            get
            {
                // A new list of names is built on every read; null Tags give an empty list.
                List<object> tags = new List<object>();
                if (ProgramInfo.Tags != null)
                {
                    ProgramInfo.Tags.ForEach(lTag => tags.Add(lTag.Name));
                }

                return tags;
            }
        }

        /// <summary>
        /// tags of the booking; an unknown name becomes a new tag
        /// </summary>
        public List<object> BookingTags
        {
            get
            {
                List<object> tags = new List<object>();
                if (Booking != null && Booking.Tags != null)
                {
                    Booking.Tags.ForEach(lTag => tags.Add(lTag.Name));
                }
                return tags;
            }
            set
            {
                // Each name is matched against ProgramInfo.Tags by equality. For example, "Food"
                // returns the existing Tag instance, while an unknown "Travel" becomes a new Tag
                // with only its Name set. A null value leaves the booking with no tags.
                List<Tag> tags = new List<Tag>();
                if (value != null)
                {
                    value.ForEach(lTag =>
                    {
                        Tag tmpTag = ProgramInfo.Tags.Find(leTag => leTag.Name.Equals(lTag));
                        tags.Add(tmpTag ?? new Tag() { Name = lTag.ToString() });
                    });
                }
                // The booking's tag list is replaced, not changed in place.
                Booking.Tags = tags;
                OnPropertyChanged(nameof(BookingTags));
            }
        }

        /// <summary>
        /// True when at least one account is not a balance account; an empty list gives false.
        /// </summary>
        public bool IsBankAccountEnabled => BankAccounts != null && BankAccounts.Any(lBankAccount => lBankAccount.IsBalance == false);

        public bool IsOffsetBooking
        {
            get => Booking.IsOffsetBooking;
            set
            {
                Booking.IsOffsetBooking = value;
                // Switching the offset off also drops the offset account; switching it on leaves
                // OffsetBankAccount as it was.
                if (value == false)
                {
                    Booking.OffsetBankAccount = null;
                }
                OnPropertyChanged(nameof(IsOffsetBooking));
            }
        }

        public bool IsExpenditure
        {
            get
            {
                // Reading has a side effect: a blank Kind is written as Expenditure before the
                // comparison.
                if (string.IsNullOrWhiteSpace(Booking.Kind))
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Expenditure;
                }
                return Booking.Kind == Finanzmanager.Model.Booking.Expenditure;
            }
            set
            {
                // Only two kinds are written: true gives Expenditure, false gives Revenue.
                Booking.Kind = value ? Finanzmanager.Model.Booking.Expenditure : Finanzmanager.Model.Booking.Revenue;
                OnPropertyChanged(nameof(IsExpenditure));
            }
        }

        /// <summary>
        /// Turning a booking into a split booking opens the split entries editor; the amount is
        /// then the sum of the entries.
        /// </summary>
        public bool IsSplitBooking
        {
            get => Booking.IsSplitBooking;
            set
            {
                Booking.IsSplitBooking = value;
                // Only switching on opens the editor, modally, with the current amount as the
                // total; switching off just clears the flag.
                if (value)
                {
                    using (EditSplitBookingEntries vmSplit = IUContainer.Resolve<EditSplitBookingEntries>(new ParameterOverride("name", lng.GetValue("EditSplitBookingEntries", "Title", "Buchung aufteilen"))))
                    {
                        vmSplit.Booking = Booking;
                        vmSplit.TotalOrderValue = Booking.Amount;
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmSplit);
                    }
                }
                OnPropertyChanged(nameof(IsSplitBooking));
                // IsAmountEnabled depends on the split flag, so it is refreshed too.
                OnPropertyChanged(nameof(IsAmountEnabled));
            }
        }

        public bool IsAmountEnabled => !Booking.IsSplitBooking;

        /// <summary>
        /// A DocumentID of zero or less means no document is linked.
        /// </summary>
        public string TagBtnLinkDokument => Booking.DocumentID <= 0 ? "NotLinked" : "isLinked";

        public string TooltipBtnLinkDokument => Booking.DocumentID <= 0
                                                    ? lng.GetValue("Global", "ToolTipNewLinkedDoc", "Verknüpfung anlegen")
                                                    : lng.GetValue("Global", "ToolTipLinkedDocShow", "Verknüpftes Dokument anzeigen");

        /// <summary>
        /// Read from the XML settings on every get; nothing is cached.
        /// </summary>
        public bool AcceptsTab
        {
            get
            {
                // A missing or unreadable setting counts as true.
                if (!bool.TryParse(ReadValueFromXml("Finanzmanager/Settings/Common", "NoticeAcceptTab"), out bool tmpresult))
                {
                    return true;
                }
                return tmpresult;
            }
            set
            {
                // bool.ToString writes "True" or "False", which the getter's TryParse reads back.
                WriteValueToXml("Finanzmanager/Settings/Common", "NoticeAcceptTab", value.ToString());
                OnPropertyChanged(nameof(AcceptsTab));
            }
        }

        /// <summary>
        /// False while the content reader is busy, with no booking, with an invalid booking, or
        /// with a disabled account. The account is checked both through the sticky flag and on the
        /// current booking, so changing the account afterwards does not re-enable saving.
        /// </summary>
        private bool CanSave => !IUContainer.Resolve<Controller.ContentReader>().IsBusy && Booking != null && Booking.IsValid && _CanSave && !Booking.RefersToDisabledBankAccount;

        #endregion
        #region methods

        private void CreateCommands()
        {
            // Clearing first lets the table be rebuilt without duplicate-key errors.
            Commands.Clear();
            AttachedCommands.Clear();

            Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired)));
            Commands.Add("BtnSave", new Command("BtnSave", lng.GetValue("Global", "BtnSave", "Speichern"), new RelayCommand(CommandFired, o => CanSave)));
            Commands.Add("BtnManageCategories", new Command("BtnManageCategories", lng.GetValue("MainWindow", "WindowTitleManageCategories", "Kategorien verwalten"), new RelayCommand(CommandFired)));
            Commands.Add("BtnManageTags", new Command("BtnManageTags", lng.GetValue("MainWindow", "WindowTitleManageTags", "Tags verwalten"), new RelayCommand(CommandFired)));
            // No label is set; the view takes its text from TagBtnLinkDokument and
            // TooltipBtnLinkDokument.
            Commands.Add("BtnLinkDocument", new Command("BtnLinkDocument", string.Empty, new RelayCommand(CommandFired)));
            // Unlinking is offered only while a document is linked.
            Commands.Add("BtnDeleteLinkDocument", new Command("BtnDeleteLinkDocument", string.Empty, new RelayCommand(CommandFired, o => Booking.DocumentID > 0)));

            // The purpose field of the view: a chosen suggestion (an earlier booking) fills the
            // booking like a template; a purpose that is no suggestion is taken as typed.
            AttachedCommands.Add("AutoCompleteSelectedIndexChanged", new AttachedCommandBehavior.SimpleCommand { ExecuteDelegate = o => { if (o is Booking lSuggestion) TakeOver(lSuggestion); } });
            AttachedCommands.Add("AutoCompleteProcessNewValue", new AttachedCommandBehavior.SimpleCommand
            {
                ExecuteDelegate = o =>
                {
                    // The CanExecute delegate refuses blank strings and non-string values.
                    Booking.Purpose = o as string;
                    // Purpose lives inside the booking, so Booking itself is notified.
                    OnPropertyChanged(nameof(Booking));
                },
                CanExecuteDelegate = o => !string.IsNullOrWhiteSpace(o as string)
            });
        }

        /// <summary>
        /// Takes kind, purpose, notice, category, accounts and tags of a template; a category that
        /// no longer exists is left empty.
        /// </summary>
        private void TakeOver(Booking Source)
        {
            // Amount, date, DocumentID and the split flag are not touched.
            Booking.Kind = Source.Kind;
            Booking.Purpose = Source.Purpose;
            Booking.Notice = Source.Notice;
            // The category is looked up by ID in the current list, so the booking holds the
            // instance the view lists. For example, a template category with ID 7 that is no
            // longer listed gives null.
            Booking.Category = Source.Category == null ? null : ProgramInfo.Categories.Find(lCategory => lCategory.ID == Source.Category.ID);
            Booking.BankAccount = Source.BankAccount;
            // The offset is taken over only when the dialog allows offsets; otherwise the offset
            // account is cleared as well.
            Booking.IsOffsetBooking = Source.IsOffsetBooking && IsOffsetBookingEnabled;
            Booking.OffsetBankAccount = Booking.IsOffsetBooking ? Source.OffsetBankAccount : null;
            // Copied into a new list, so later tag edits leave the source's list unchanged.
            Booking.Tags = new List<Tag>(Source.Tags);
            OnPropertyChanged(nameof(Booking));
            OnPropertyChanged(nameof(BookingTags));
            OnPropertyChanged(nameof(IsExpenditure));
            OnPropertyChanged(nameof(IsOffsetBooking));
        }

        private void CommandFired(object Parameter)
        {
            // A null parameter is ignored; the command name comes from the parameter's string
            // form.
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnCancel":
                    DialogResult = WindowResults.Cancel;
                    CloseView = true;
                    break;

                case "BtnSave":
                    // The message is shown and the dialog stays open with DialogResult unchanged.
                    if (!Booking.IsValid)
                    {
                        App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("Global",
                                                                                           "NewBookingError",
                                                                                           "Es wurde nicht alles korrekt ausgefüllt.Bitte achten Sie darauf dass kein Feld leer ist oder die Kategorie nicht den Wert \"#Placeholder#\" enthält."),
                                                                              "#Placeholder#",
                                                                              lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen")));
                        return;
                    }

                    // Set before the event, so listeners already see Ok.
                    DialogResult = WindowResults.Ok;
                    // Listeners save before the view closes, so they still read the edited
                    // booking.
                    CloseViewWithSave?.Invoke(this, new EventArgs());

                    CloseView = true;
                    break;

                case "BtnLinkDocument":
                    var vmd = IUContainer.Resolve<ManageDocuments>(new ParameterOverride("name", lng.GetValue("MainWindow", "MnuManageDocsTitle", "Dokumentenverwaltung")));
                    // The handler is attached before Initialize is called, so it is in place when
                    // Initialized is raised. It shows the document dialog and links a document
                    // only on Apply.
                    vmd.Initialized += (o, e) =>
                    {
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmd);
                        if (vmd.GetDialogResult == WindowResults.Apply)
                        {
                            Booking.DocumentID = vmd.SelectedDocument.ID;
                        }
                    };
                    // The current DocumentID is passed so the document dialog can start from the
                    // linked document.
                    vmd.Initialize(Booking.DocumentID, true);
                    break;

                case "BtnDeleteLinkDocument":
                    // Zero marks the booking as unlinked, as TagBtnLinkDokument reads it.
                    Booking.DocumentID = 0;
                    break;

                case "BtnManageCategories":
                    using (ManageCategories vmCategories = IUContainer.Resolve<ManageCategories>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageCategories", "Kategorien verwalten"))))
                    {
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmCategories);
                        // Categories returns the global list, so the view is told to re-read it
                        // after the dialog has edited it.
                        OnPropertyChanged(nameof(Categories));
                    }
                    break;

                case "BtnManageTags":
                    using (ManageTags vmTags = IUContainer.Resolve<ManageTags>(new ParameterOverride("name", lng.GetValue("MainWindow", "WindowTitleManageTags", "Tags verwalten"))))
                    {
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmTags);
                        // The tag names are rebuilt on the next read of TagSource.
                        OnPropertyChanged(nameof(TagSource));
                    }
                    break;
            }
            // Several commands change DocumentID.
            OnPropertyChanged(nameof(TooltipBtnLinkDokument));
            OnPropertyChanged(nameof(TagBtnLinkDokument));
        }

        #endregion
    }
}
