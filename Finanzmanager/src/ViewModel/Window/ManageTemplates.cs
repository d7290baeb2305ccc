/*
 * Backs the window for managing booking templates: selecting, adding, editing and deleting them,
 * plus a persisted toggle for a search panel. Add and edit open an EditBooking dialog in template
 * mode, and its save event calls Save, which inserts or updates through the data-access Main
 * repository. Deletes go through the same repository. After every save attempt and every confirmed
 * delete, UpdateStoredTemplates reloads the current user's templates into
 * ProgramInfo.BookingTemplates, refreshes ProgramInfo.Tags and clears the selection. No other code
 * here touches the shared template list.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Helper;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Repositories;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageTemplates : ViewModelBase
    {
        private BookingTemplate _SelectedTemplate;

        public ManageTemplates(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            CreateCommands();
        }

        /// <summary>
        /// CanDelete reads this value, and UpdateStoredTemplates sets it to null after each reload.
        /// </summary>
        public BookingTemplate SelectedTemplate
        {
            get
            {
                return _SelectedTemplate;
            }

            set
            {
                _SelectedTemplate = value;
                this.OnPropertyChanged("SelectedTemplate");
            }
        }

        /// <summary>
        /// The value lives in ProgramSetting, resolved from the container. A change is written to
        /// the settings XML under the BookingTemplates node and then announced, while setting the
        /// same value again writes nothing.
        /// </summary>
        public bool ShowSearchPanel
        {
            get
            {
                return IUContainer.Resolve<ProgramSetting>().BookingTemplatesSearchPanelActive;
            }

            set
            {
                if (value.Equals(ShowSearchPanel) == false)
                {
                    IUContainer.Resolve<ProgramSetting>().BookingTemplatesSearchPanelActive = value;
                    WriteValueToXml("Finanzmanager/Settings/BookingTemplates", "SearchPanel", value.ToString());
                    OnPropertyChanged("ShowSearchPanel");
                }
            }
        }

        /// <summary>
        /// Save treats an ID of 0 or less as not yet stored, so such templates cannot be deleted.
        /// </summary>
        private bool CanDelete
        {
            get
            {
                if (SelectedTemplate != null && SelectedTemplate.ID > 0)
                {
                    return true;
                }

                return false;
            }
        }

        private void CreateCommands()
        {
            this.Commands.Clear();
            // Both collections are cleared so that a repeated call starts without existing keys.
            this.AttachedCommands.Clear();

            this.Commands.Add("BtnAdd", new Command("BtnAdd", lng.GetValue("Global", "BtnAdd", "Hinzufügen"), new RelayCommand(this.CommandFired)));
            this.Commands.Add("BtnDelete", new Command("BtnDelete", lng.GetValue("Global", "Delete", "Löschen"), new RelayCommand(this.CommandFired, delegate (object o) { return CanDelete; })));

            this.AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand()
            {
                CanExecuteDelegate = delegate (object o)
                {
                    return CanDelete;
                },
                 ExecuteDelegate = delegate (object o)
                {
                    Edit();
                } 
            });
        }

        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnDelete":
                    {
                        // Asks for confirmation with the template's description in place of the
                        // placeholder. Only Yes goes on to delete.
                        if (App.ShowMsgBox(Common.ReplaceString(lng.GetValue("ManageTemplates", "DeleteTemplate", "Möchten Sie die Kategorie \"#Placeholder#\" wirklich löschen?"), "#Placeholder#", SelectedTemplate.Description), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            // Deletes by a filter string built from the numeric ID. The reload
                            // that follows drops the template from ProgramInfo.BookingTemplates
                            // and clears the selection.
                            IUContainer.Resolve<Main>().BookingTemplate.Delete(string.Format("ID = {0}", SelectedTemplate.ID));

                            UpdateStoredTemplates();
                        }

                        break;
                    }
                case "BtnAdd":
                    {
                        using (var lEdit = IUContainer.Resolve<EditBooking>(new ParameterOverride("name", lng.GetValue("ManageTemplates", "NewTemplateTitel", "Neue Vorlage"))))
                        {
                            // The new template is built with the translated booking kinds and
                            // bound to the current user. IsTemplateEditing is set before the
                            // dialog is shown.
                            lEdit.Booking = new BookingTemplate(ProgramInfo.TranslatedBookingKinds) { User = ProgramInfo.CurrentUser };
                            lEdit.IsTemplateEditing = true;
                            lEdit.CloseViewWithSave += delegate(object s, EventArgs e)
                            {
                                Save((BookingTemplate)((EditBooking)s).Booking);
                            };
                            IUContainer.Resolve<WindowController>().ShowDialog(lEdit, null);
                        }

                        break;
                    }
            }
        }

        private void Edit()
        {
            if (SelectedTemplate == null)
            {
                return;
            }

            using (var lEdit = IUContainer.Resolve<EditBooking>(new ParameterOverride("name", SelectedTemplate.Description)))
            {
                // The dialog works on a BookingTemplate constructed from the selection, not on the
                // selected instance. Its ID later decides whether Save updates or inserts.
                lEdit.Booking = new BookingTemplate(SelectedTemplate);
                lEdit.IsTemplateEditing = true;
                lEdit.CloseViewWithSave += delegate (object s, EventArgs e)
                {
                    this.Save((BookingTemplate)((EditBooking)s).Booking);
                };
                IUContainer.Resolve<WindowController>().ShowDialog(lEdit, null);
            }
        }

        /// <summary>
        /// Returns the repository's result: Update when the ID is positive, Insert otherwise, and
        /// false for null. Errors show a localized message, go to the global handler wrapped with a
        /// function label, and return false. The finally block reloads on every path, null
        /// included, so the shared list and the selection are refreshed even after a failure.
        /// </summary>
        private bool Save(BookingTemplate BookingTemplate)
        {
            try
            {
                if (BookingTemplate == null)
                {
                    return false;
                }

                if (BookingTemplate.ID > 0)
                {
                    return IUContainer.Resolve<Main>().BookingTemplate.Update(BookingTemplate);
                }
                
                return IUContainer.Resolve<Main>().BookingTemplate.Insert(BookingTemplate);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("ManageTemplates", "SaveError", "Leider ist beim Speichern der Vorlage ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException("Function [SaveValues]", ex));

                return false;
            }
            finally
            {
                UpdateStoredTemplates();
            }
        }

        /// <summary>
        /// Replaces ProgramInfo.BookingTemplates with the current user's stored templates. Each
        /// gets a translated kind name and the expenditure or revenue colour from ProgramSetting,
        /// and any kind other than Booking.Expenditure is treated as revenue. If GetAll returns
        /// null the shared list stays as it was, but the selection is still cleared and tags are
        /// still reloaded.
        /// </summary>
        private void UpdateStoredTemplates()
        {
            List<BookingTemplate> lBookingTemplates = IUContainer.Resolve<Main>().BookingTemplate.GetAll(ProgramInfo.CurrentUser);
            if (lBookingTemplates != null)
            {
                lBookingTemplates.ForEach(delegate (BookingTemplate lTemplate)
                {
                    if (lTemplate.Kind == Booking.Expenditure)
                    {
                        lTemplate.KindTranslated = lng.GetValue("Global", "ExpenditureItem", "Ausgabe");
                        lTemplate.Color = (Color)ProgramSetting.ExpenditureColor;
                    }
                    else
                    {
                        lTemplate.KindTranslated = lng.GetValue("Global", "RevenueItem", "Einnahme");
                        lTemplate.Color = (Color)ProgramSetting.RevenueColor;
                    }
                });
                // Reset after the display fields are filled in, so whatever those setters do to
                // IsChanged, every loaded template starts out unchanged.
                lBookingTemplates.ForEach(delegate (BookingTemplate lBookingTemplate)
                {
                    lBookingTemplate.IsChanged = false;
                });

                ProgramInfo.BookingTemplates = lBookingTemplates;
            }

            // Clearing the selection raises SelectedTemplate and makes CanDelete false until
            // another template is picked.
            SelectedTemplate = null;
            ProgramInfo.Tags = IUContainer.Resolve<Main>().Tags.GetAll();
        }
    }
}
