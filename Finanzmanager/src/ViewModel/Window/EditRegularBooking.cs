/*
 * Backs the dialog that creates or edits a recurring booking. The constructor builds a blank
 * booking for the current user, preset with a default or selected bank account. Assigning Booking
 * swaps in a loaded booking, keeps a second instance in OriginalBooking, and splits its
 * '#'-separated individual dates into IndividualDates. The view binds to wrapper properties that
 * read and write straight through to EditBooking, turning interval types into localized text and
 * tag names into Tag objects. Every button goes through CommandFired by command name, and
 * date-navigator clicks add dates through an attached command. On OK the dates are joined back
 * into IntervallDate before CloseViewWithSave is raised, so subscribers see the serialized form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class EditRegularBooking : ViewModelBase
    {
        #region enums
        public enum RdbArt
        {
            Einnahme,
            Ausgabe
        }
        public enum RdbIntervallKind
        {
            Intervall,
            IntervallDate
        }
        #endregion
        #region fields
        /// <summary>
        /// Indicates if the amount field should be enabled or disabled
        /// </summary>
        public bool IsAmountEnabled { get; set; } = true;

        /// <summary>
        /// date selected in date navigator individual dates
        /// </summary>
        private DateTime _SelectedIndividualDate;

        /// <summary>
        /// Kategorie
        /// </summary>
        private Category _SelectedCategory;

        /// <summary>
        /// Set to false by the Booking setter when the loaded booking refers to a disabled bank
        /// account. Nothing in this class sets it back to true, so OK stays disabled for the rest
        /// of the dialog's life.
        /// </summary>
        private bool _CanOk = true;

        /// <summary>
        /// Backing list for IndividualDates. The navigator handler keeps it sorted, and after each
        /// in-place change it is replaced by a copy so the binding receives a new reference.
        /// </summary>
        private List<DateTime> _IndividualDates = new List<DateTime>();

        /// <summary>
        /// uniqueID of the edited booking
        /// </summary>
        public string UniqueID { get; set; } = string.Empty;
        #endregion
        #region events

        /// <summary>
        /// Raised only from the OK branch, after validation and after IntervallDate has been
        /// rebuilt from IndividualDates. CloseView is set only after the handlers have run.
        /// </summary>
        public event EventHandler CloseViewWithSave;

        #endregion
        #region ctor

        /// <summary>
        /// OriginalBooking starts as a blank booking so it is not null before Booking is ever
        /// assigned. Commands are created before EditBooking exists, which works because the OK
        /// predicate reads Booking only when it is queried.
        /// </summary>
        public EditRegularBooking(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            OriginalBooking = new RegularBooking(ProgramInfo.TranslatedBookingKinds)
            {
                User = ProgramInfo.CurrentUser
            };
            CreateCommands();

            // The first account flagged IsDefault with a positive ID wins. Otherwise the globally
            // selected account is used if its ID is positive, and otherwise BankAccount stays
            // null. Example: if no account is default and the selected account has ID 3, the new
            // booking gets account 3.
            var tmpBankAccount = ProgramInfo.BankAccounts.Find(lBankAccount => lBankAccount.IsDefault && lBankAccount.ID > 0);

            if (tmpBankAccount == null && ProgramInfo.SelectedBankAccount != null && ProgramInfo.SelectedBankAccount.ID > 0)
            {
                tmpBankAccount = ProgramInfo.SelectedBankAccount;
            }
            EditBooking = new RegularBooking(ProgramInfo.TranslatedBookingKinds)
            {
                User = ProgramInfo.CurrentUser,
                BankAccount = tmpBankAccount
            };
        }
        #endregion
        #region properties

        /// <summary>
        /// Booking selected in view
        /// </summary>
        public RegularBooking Booking
        {
            get => EditBooking;
            set
            {
                // An offset booking with a positive link ID is not edited itself. Its counterpart
                // is loaded by OffsetBookingID for the current user and edited instead. If that
                // lookup returns null, a blank booking is edited.
                if (value.IsOffsetBooking && value.OffsetBookingID > 0)
                {
                    RegularBooking tmpBooking = IUContainer.Resolve<Main>().RegularBooking.GetSingleContent(ProgramInfo.CurrentUser.ID, value.OffsetBookingID);
                    if (tmpBooking != null)
                    {
                        value = tmpBooking;
                    }
                    else
                    {
                        value = new RegularBooking(ProgramInfo.TranslatedBookingKinds);
                    }
                }
                EditBooking = value;
                // EditBooking is the same instance the caller passed in (or the one loaded above),
                // so bound edits change that object directly. OriginalBooking is built from it
                // through the RegularBooking(RegularBooking) constructor.
                OriginalBooking = new RegularBooking(value);

                if (!value.IsIntervall)
                {
                    // IntervallDate holds short date strings joined with '#'. RemoveEmptyEntries
                    // makes an empty string yield no dates and turns "a##b" into two entries.
                    // DateTime.Parse uses the current culture and throws FormatException on text
                    // it cannot read. Dates are appended to IndividualDates, which is not cleared
                    // here.
                    foreach (string s in value.IntervallDate.Split(new[] { '#' }, StringSplitOptions.RemoveEmptyEntries).ToList())
                    {
                        IndividualDates.Add(DateTime.Parse(s));
                    }
                }
                // A booking on a disabled account can be viewed, but this flag and the
                // RefersToDisabledBankAccount check in CanOk both block saving it.
                if (EditBooking.RefersToDisabledBankAccount)
                {
                    _CanOk = false;
                }
            }
        }

        public RegularBooking OriginalBooking { get; private set; }
        public RegularBooking EditBooking { get; private set; }

        /// <summary>
        /// Tags selectable in the view
        /// </summary>
        public List<object> TagSource
        {
            get
            {
                // Rebuilt from the global tag list's names on every read. Raising PropertyChanged
                // for TagSource after the tag dialog is therefore enough to show added or renamed
                // tags.
                List<object> tags = new List<object>();
                if (ProgramInfo.Tags != null)
                {
                    ProgramInfo.Tags.ForEach(lTag => tags.Add(lTag.Name));
                }

                return tags;
            }
        }

        /// <summary>
        /// tags of the booking
        /// </summary>
        public List<object> BookingTags
        {
            get
            {
                List<object> tags = new List<object>();
                if (Booking.Tags != null)
                {
                    Booking.Tags.ForEach(lTag => tags.Add(lTag.Name));
                }
                return tags;
            }
            set
            {
                // Null clears the booking's tags to an empty list rather than null, so the
                // getter's null check is not needed afterwards.
                if (value == null)
                {
                    Booking.Tags = new List<Tag>();
                }
                else
                {
                    List<Tag> tags = new List<Tag>();
                    value.ForEach(lTag =>
                    {
                        // string.Equals(object) matches only when the item is a string with the
                        // same text. Names without a matching global tag become new Tag objects
                        // that carry only the name. Example: ["Car", "New"], where only "Car"
                        // exists globally, yields the existing Car tag plus a fresh Tag named
                        // "New".
                        Tag tmpTag = ProgramInfo.Tags.Find(leTag => leTag.Name.Equals(lTag));
                        if (tmpTag != null)
                        {
                            tags.Add(tmpTag);
                        }
                        else
                        {
                            tags.Add(new Tag()
                            {
                                Name = lTag.ToString()
                            });
                        }

                    });

                    Booking.Tags = tags;
                }
                OnPropertyChanged(nameof(BookingTags));
            }
        }
        /// <summary>
        /// Determines if the bank account property is disaabled or enabled.
        /// </summary>
        public bool IsBankAccountEnabled
        {
            get
            {
                // Enabled only when at least one account has IsBalance false. A null list or a
                // list of only balance accounts disables the selector.
                if (ProgramInfo.BankAccounts == null || ProgramInfo.BankAccounts.Where(lBankAccount => lBankAccount.IsBalance == false).Count() <= 0)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Is true if this booking is linked to another booking.
        /// </summary>
        public bool IsOffsetBooking
        {
            get => Booking.IsOffsetBooking;
            set
            {
                Booking.IsOffsetBooking = value;
                // Turning the link off also drops the offset account, so a later save does not
                // carry a stale counter account.
                if (value == false)
                {
                    Booking.OffsetBankAccount = null;
                }
                OnPropertyChanged(nameof(IsOffsetBooking));
            }
        }

        /// <summary>
        /// If the booking kind is expenditure, it returns true, otherwise false
        /// </summary>
        public bool IsExpenditure
        {
            get
            {
                // The getter has a side effect: an empty or whitespace Kind is set to Expenditure
                // the first time the view reads this, so a new booking defaults to an expenditure.
                if (string.IsNullOrWhiteSpace(Booking.Kind))
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Expenditure;
                }
                if (Booking.Kind == Finanzmanager.Model.Booking.Expenditure)
                {
                    return true;
                }
                return false;
            }
            set
            {
                // True maps to Expenditure and false maps to Revenue; there is no third state.
                if (value == false)
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Revenue;
                }
                if (value == true)
                {
                    Booking.Kind = Finanzmanager.Model.Booking.Expenditure;
                }
                OnPropertyChanged(nameof(IsExpenditure));
            }
        }

        /// <summary>
        /// Determines whether the booking recurs in an interval or on individual dates
        /// </summary>
        public RdbIntervallKind RdbIntervall
        {
            get
            {
                if (Booking.IsIntervall)
                {
                    return RdbIntervallKind.Intervall;
                }
                return RdbIntervallKind.IntervallDate;
            }
            set
            {
                // Switching to interval mode writes the interval currently shown in
                // SelectedIntervallType back into Booking.Intervall. It does this by finding the
                // enum name whose translation equals that text; if several names share a
                // translation, the last one wins. Switching to individual dates only clears
                // IsIntervall and leaves Intervall as it was.
                if (value == RdbIntervallKind.Intervall)
                {
                    Booking.IsIntervall = true;
                    foreach (string name in Enum.GetNames(typeof(RegularBooking.IntervallTypes)))
                    {
                        if (lng.GetValue("IntervallTypes", name, "Error!") == SelectedIntervallType)
                        {
                            Booking.Intervall = (RegularBooking.IntervallTypes)Enum.Parse(typeof(RegularBooking.IntervallTypes), name);
                            OnPropertyChanged(nameof(SelectedIntervallType));
                        }
                    }
                }
                else
                {
                    Booking.IsIntervall = false;
                }

                OnPropertyChanged(nameof(RdbIntervall));
            }
        }

        /// <summary>
        /// Intervallarten
        /// </summary>
        public List<string> Intervalltypes
        {
            get
            {
                List<string> types = new List<string>();

                // This fixed order decides the order of the dropdown entries. It places enum
                // values 11 and 12 directly after 4 instead of at the end. Each value is mapped to
                // its enum name and then to localized text, with "Error" when no translation
                // exists.
                List<int> lists = new List<int>()
                {
                    1, 2, 3, 4, 11, 12, 5, 6, 7, 8, 9, 10
                };

                foreach (int i in lists)
                {
                    types.Add(lng.GetValue("IntervallTypes",
                                           Enum.GetName(typeof(RegularBooking.IntervallTypes),
                                                        i),
                                           "Error"));
                }

                return types;
            }
        }

        /// <summary>
        /// Selected intervall type
        /// </summary>
        public string SelectedIntervallType
        {
            // The interval is exchanged with the view as translated text, not as an enum value, so
            // the getter and setter depend on the same translation lookup.
            get => lng.GetValue("IntervallTypes",
                                Booking.Intervall.ToString(),
                                "Error!");
            set
            {
                // A value that matches no translation leaves Booking.Intervall unchanged and
                // raises no notification.
                foreach (string name in Enum.GetNames(typeof(RegularBooking.IntervallTypes)))
                {
                    if (lng.GetValue("IntervallTypes", name, "Error!") == value)
                    {
                        Booking.Intervall = (RegularBooking.IntervallTypes)Enum.Parse(typeof(RegularBooking.IntervallTypes), name);
                        OnPropertyChanged(nameof(SelectedIntervallType));
                    }
                }
            }
        }

        /// <summary>
        /// Liste der Daten für die Einzeldatumsbuchungen
        /// </summary>
        public List<DateTime> IndividualDates
        {
            get => _IndividualDates;
            set
            {
                // Only reassignment notifies the view. Callers that change the list in place
                // therefore reassign a copy afterwards.
                _IndividualDates = value;
                OnPropertyChanged(nameof(IndividualDates));
            }
        }

        /// <summary>
        /// the date selected in the view
        /// </summary>
        public DateTime SelectedIndividualDate
        {
            get => _SelectedIndividualDate;
            set
            {
                _SelectedIndividualDate = value;
                OnPropertyChanged(nameof(SelectedIndividualDate));
            }
        }

        /// <summary>
        /// Determines the tag image that shows used links in direct access buttons
        /// </summary>
        public string TagBtnLinkDokument
        {
            get
            {
                // A DocumentID of zero or less means no linked document. The returned strings are
                // image keys that the view resolves.
                if (Booking.DocumentID <= 0)
                {
                    return "NotLinked";
                }
                return "isLinked";
            }
        }

        /// <summary>
        /// Determines the tooltip for the tag image that shows used links in direct access buttons active
        /// </summary>
        public string TooltipBtnLinkDokument
        {
            get
            {
                // Uses the same DocumentID test as TagBtnLinkDokument, so the tooltip and the
                // image always agree.
                if (Booking.DocumentID <= 0)
                {
                    return lng.GetValue("Global", "ToolTipNewLinkedDoc", "Verknüpfung anlegen");
                }
                return lng.GetValue("Global", "ToolTipLinkedDocShow", "Verknüpftes Dokument anzeigen");
            }
        }

        /// <summary>
        /// Determines if the booking can be saved
        /// </summary>
        private bool CanOk => !IUContainer.Resolve<Controller.ContentReader>().IsBusy && Booking != null && Booking.IsValid && _CanOk && !Booking.RefersToDisabledBankAccount;

        #endregion
        #region from interface

        public bool AcceptsTab
        {
            get
            {
                // A missing or unparsable setting counts as true. The setter writes bool.ToString
                // ("True"/"False"), which bool.TryParse reads back.
                if (!bool.TryParse(ReadValueFromXml("Finanzmanager/Settings/Common", "NoticeAcceptTab"), out bool tmpresult))
                {
                    return true;
                }
                return tmpresult;
            }
            set
            {
                WriteValueToXml("Finanzmanager/Settings/Common", "NoticeAcceptTab", value.ToString());
                OnPropertyChanged(nameof(AcceptsTab));
            }
        }

        #endregion
        #region methods
        private void CreateCommands()
        {
            // Commands is cleared first so the keys added below are unique. Only BtnOk and
            // BtnDelIndDate have CanExecute predicates; the others are always enabled.
            Commands.Clear();
            Action<object> commandFired = CommandFired;

            Commands.Add("BtnCancel", new Command(CommandNames.BtnCancel,
                                                  lng.GetValue("Global", "BtnCancel", "Abbrechen"),
                                                  new RelayCommand(commandFired, null)));

            Commands.Add("BtnOk", new Command(CommandNames.BtnOk,
                                              lng.GetValue("Global", "BtnOk", "Ok"),
                                              new RelayCommand(commandFired, o => CanOk)));

            Commands.Add("BtnManageCategories", new Command(CommandNames.BtnManageCategories,
                                                            lng.GetValue("MainWindow", "WindowTitleManageCategories", "Kategorien verwalten"),
                                                            new RelayCommand(CommandFired, null)));

            Commands.Add("BtnManageTags", new Command(CommandNames.BtnManageTags,
                                                      lng.GetValue("MainWindow", "WindowTitleManageTags", "Tags verwalten"),
                                                      new RelayCommand(CommandFired, null)));

            Commands.Add("BtnLinkDocument", new Command(CommandNames.BtnLinkDocument,
                                                        string.Empty,
                                                        new RelayCommand(commandFired, null)));

            Commands.Add("BtnDeleteLinkDocument", new Command(CommandNames.BtnDeleteLinkDocument,
                                                              string.Empty,
                                                              new RelayCommand(commandFired, null)));

            Commands.Add("BtnDelIndDate", new Command(CommandNames.BtnDelIndDate,
                                                              "-",
                                                              new RelayCommand(commandFired,
                                                                               o => Common.IsDate(SelectedIndividualDate) && SelectedIndividualDate.ToShortDateString() != "01.01.0001")));

            // The navigator's click passes its selected-dates collection as the argument, which
            // arrives in the handler as sender.
            AttachedCommands.Add("DateNavigatorPreviewMouseLeftButtonUp", new AttachedCommandBehavior.SimpleCommand
            {
                ExecuteDelegate = DateNavigator_PreviewMouseLeftButtonUp
            });

        }

        /// <summary>
        /// Only the first date in the passed collection is used. The call is ignored if the
        /// argument is not an ICollection&lt;DateTime&gt;, is empty, or holds a date already in the
        /// list. Example: the list holds d5 and a click selects d2; the result is d2, d5, published
        /// as a new list.
        /// </summary>
        private void DateNavigator_PreviewMouseLeftButtonUp(object sender)
        {
            if (sender != null && sender is ICollection<DateTime>)
            {
                ICollection<DateTime> tmp = (ICollection<DateTime>)sender;
                if (tmp.Count <= 0)
                {
                    return;
                }
                if (IndividualDates.Contains(tmp.ToList<DateTime>()[0]))
                {
                    return;
                }
                IndividualDates.Add(tmp.ToList<DateTime>()[0]);
                IndividualDates.Sort();
                // Add and Sort change the list in place without notifying, so a copy is assigned
                // to raise IndividualDates.
                IndividualDates = new List<DateTime>(_IndividualDates);
            }
        }

        private void CommandFired(object Parameter)
        {
            // A null parameter returns before the link image and tooltip are refreshed.
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnCancel":
                    CloseView = true;
                    break;

                case "BtnOk":
                    // IsValid is checked again here. If it fails, the message box is shown with
                    // "#Placeholder#" replaced by the translated category hint, and the method
                    // returns early, skipping the link refresh.
                    if (!Booking.IsValid)
                    {
                        App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("Global",
                                                                                           "NewBookingError",
                                                                                           "Es wurde nicht alles korrekt ausgefüllt.Bitte achten Sie darauf dass kein Feld leer ist oder die Kategorie nicht den Wert \"#Placeholder#\" enthält."),
                                                                              "#Placeholder#",
                                                                              lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen")));
                        return;
                    }

                    // Only individual-date bookings are rebuilt; interval bookings keep their
                    // stored IntervallDate. Dates a, b and c become "a#b#c", the same format the
                    // Booking setter splits. An empty list gives an empty string.
                    if (!Booking.IsIntervall)
                    {
                        Booking.IntervallDate = string.Empty;
                        foreach (DateTime individualDate in IndividualDates)
                        {
                            if (string.IsNullOrWhiteSpace(Booking.IntervallDate))
                            {
                                Booking.IntervallDate += individualDate.ToShortDateString();
                            }
                            else
                            {
                                Booking.IntervallDate += "#" + individualDate.ToShortDateString();
                            }
                        }
                    }

                    // Raised before CloseView is set, so save handlers run while this view model
                    // still holds the edited booking.
                    CloseViewWithSave?.Invoke(this, new EventArgs());

                    CloseView = true;
                    break;

                case CommandNames.BtnDelIndDate:
                    // Remove deletes the first equal date. The copy then notifies the view, and
                    // resetting the selection re-evaluates the delete button's predicate.
                    IndividualDates.Remove(SelectedIndividualDate);
                    IndividualDates = new List<DateTime>(_IndividualDates);
                    SelectedIndividualDate = new DateTime();
                    break;
                case "BtnLinkDocument":
                    var vmd = IUContainer.Resolve<ManageDocuments>(new ParameterOverride("name", lng.GetValue("MainWindow", "MnuManageDocsTitle", "Dokumentenverwaltung")));
                    // The handler is attached before Initialize is called, so the Initialized
                    // event cannot be missed. The document dialog is shown from it. Only an Apply
                    // result copies the chosen document's ID onto the booking.
                    vmd.Initialized += (o, e) =>
                    {
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmd);
                        if (vmd.GetDialogResult == WindowResults.Apply)
                        {
                            Booking.DocumentID = vmd.SelectedDocument.ID;
                        }
                    };
                    vmd.Initialize(Booking.DocumentID, true);
                    break;

                case "BtnDeleteLinkDocument":
                    // Zero is the "not linked" value that TagBtnLinkDokument and
                    // TooltipBtnLinkDokument test for. The refresh after the switch updates both.
                    Booking.DocumentID = 0;
                    break;
                case "BtnManageCategories":

                    ManageCategories vmCategorie = IUContainer.Resolve<ManageCategories>(new ParameterOverride("name",
                                                                                                                lng.GetValue("MainWindow",
                                                                                                                             "WindowTitleManageCategories",
                                                                                                                             "Kategorien verwalten")));
                    // The category dialog is shown modally; nothing on this view model is
                    // refreshed afterwards.
                    IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmCategorie);
                    break;

                case "BtnManageTags":
                    using (ManageTags vmTags = IUContainer.Resolve<ManageTags>(new ParameterOverride("name",
                                                                                                     lng.GetValue("MainWindow",
                                                                                                                  "WindowTitleManageTags",
                                                                                                                  "Tags verwalten"))))
                    {
                        IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(vmTags);
                        // The tag dialog is disposed when the using block ends. TagSource is
                        // notified first so the view re-reads the global tag names it may have
                        // changed.
                        OnPropertyChanged(nameof(TagSource));
                    }
                    break;
            }
            // Runs after every non-null command, including unknown names, so the link image and
            // tooltip always reflect the current DocumentID.
            OnPropertyChanged(nameof(TooltipBtnLinkDokument));
            OnPropertyChanged(nameof(TagBtnLinkDokument));
        }

        #endregion
    }
}
