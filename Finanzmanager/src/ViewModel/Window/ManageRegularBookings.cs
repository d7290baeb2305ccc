/*
 * Backs the window that lists recurring bookings. It wraps the shared ProgramInfo.RegularBookings
 * list into row objects, can hide bookings whose dates have all passed, and offers add, delete and
 * edit actions. Add and edit open an EditRegularBooking dialog from the Unity container, and its
 * CloseViewWithSave event is routed to Create or Save. Those write through the RegularBooking
 * controller, reload all content on a background task and then raise a change for DataRows. The
 * view gets no cached list: each change notification makes it read DataRows again, which rebuilds
 * the rows from the current shared list.
 */
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageRegularBookings : ViewModelBase
    {
        /// <summary>
        /// Starts as true, so the list opens with expired bookings hidden.
        /// </summary>
        private bool _HideOldValues = true;

        public ManageRegularBookings(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            CreateCommands();

            ProgramInfo.RepositoryUpdated += delegate (object o, EventArgs e)
            {
                // The view binds to DataRows, which is rebuilt from the reloaded bookings.
                this.OnPropertyChanged("DataRows");
            };
        }

        /// <summary>
        /// Plain auto-property with no change notification. Delete and edit act on its
        /// RegularBooking, and the command guards test it for null.
        /// </summary>
        public Control.RegularBookingDataRow SelectedDataRow { get; set; }

        public bool HideOldValues
        {
            get
            {
                return _HideOldValues;
            }

            set
            {
                // Raising DataRows makes the view fetch the list again with the new filter
                // applied, and the flag itself is announced after that.
                _HideOldValues = value;
                this.OnPropertyChanged("DataRows");
                this.OnPropertyChanged("HideOldValues");
            }
        }

        /// <summary>
        /// Rebuilt on every read, so each change notification yields a new list of new row objects
        /// over the same RegularBooking instances.
        /// </summary>
        public List<Control.RegularBookingDataRow> DataRows
        {
            get
            {
                if (!HideOldValues)
                {
                    return ToRegularBookingDataRowList(ProgramInfo.RegularBookings);
                }

                // Keeps a booking that can still fall due. Interval bookings stay when today is on
                // or before EndDate or the booking is open-ended. Other bookings hold
                // '#'-separated dates in IntervallDate and stay when any valid date is today or
                // later. Example: today is the 10th and the dates are the 5th and the 20th of this
                // month; the 5th fails, the 20th passes, so the booking stays.
                return ToRegularBookingDataRowList(ProgramInfo.RegularBookings.FindAll(delegate (RegularBooking lRegularBooking)
                {
                    if (lRegularBooking.IsIntervall)
                    {
                        // Both sides go through ToShortDateString and back, which drops the time
                        // of day so only calendar days are compared. A Compare result of 0 or less
                        // means today is not after the end date.
                        if ((DateTime.Compare(DateTime.Parse(DateTime.Now.ToShortDateString()), Convert.ToDateTime(lRegularBooking.EndDate.ToShortDateString()))) <= 0 || lRegularBooking.IsOpenEnd)
                        {
                            return true;
                        }
                    }
                    else
                    {
                        // Entries that Common.IsDate rejects are skipped, so IsOpenEnd is only
                        // consulted once a valid entry is found. A booking with no valid entry is
                        // hidden even when it is open-ended.
                        foreach (var lDate in lRegularBooking.IntervallDate.Split('#'))
                        {
                            if (Common.IsDate(lDate))
                            {
                                if ((DateTime.Compare(DateTime.Parse(DateTime.Now.ToShortDateString()), DateTime.Parse(lDate))) <= 0 || lRegularBooking.IsOpenEnd)
                                {
                                    return true;
                                }
                            }
                        }
                    }

                    return false;
                }));
            }
        }

        private void CreateCommands()
        {
            // Clearing first means a repeated call does not run into keys that are already
            // present.
            this.Commands.Clear();

            this.Commands.Add("BtnAdd", new Command("BtnAdd", lng.GetValue("Global", "BtnAdd", "Hinzufügen"), new RelayCommand(this.CommandFired)));
            // Delete and the row double-click are enabled only while a row is selected. Add is
            // always enabled.
            this.Commands.Add("BtnDelete", new Command("BtnDelete", lng.GetValue("Global", "Delete", "Löschen"), new RelayCommand(this.CommandFired, delegate (object o)
            {
                return SelectedDataRow != null;
            })));

            this.AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand()
            {
                ExecuteDelegate = RowDoubleClick,
                CanExecuteDelegate = delegate (object o)
                {
                    return SelectedDataRow != null;
                }
            });
        }


        /// <summary>
        /// Dispatches on the parameter's string form. A null parameter or an unrecognised name does
        /// nothing.
        /// </summary>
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
                        // Nothing in this branch raises DataRows, so the list refreshes only
                        // through notifications such as RepositoryUpdated.
                        IUContainer.Resolve<Controller.RegularBooking>().DeleteRegular(SelectedDataRow.RegularBooking, false);

                        return;
                    }
                case "BtnAdd":
                    {
                        // Create is attached before ShowDialog so that a save made in the dialog
                        // reaches it. The using block disposes the dialog once ShowDialog returns.
                        using (var lEdit = IUContainer.Resolve<EditRegularBooking>(new ParameterOverride("name", lng.GetValue("ManageCurrent", "NewCurrent", "Neue laufende Einnahme oder Ausgabe anlegen"))))
                        {
                            lEdit.CloseViewWithSave += Create;
                            IUContainer.Resolve<WindowController>().ShowDialog(lEdit, null);
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Handles a save from the edit dialog. All content is reloaded on a background task only
        /// when CompareTwoRegular returns true. DataRows is raised after that reload so the view
        /// rebuilds from the reloaded bookings.
        /// </summary>
        private void Save(object sender, EventArgs e)
        {
            try
            {
                EditRegularBooking lRegularBooking = (EditRegularBooking)sender;

                if (IUContainer.Resolve<Controller.RegularBooking>().CompareTwoRegular(lRegularBooking.OriginalBooking, lRegularBooking.EditBooking))
                {
                    System.Threading.Tasks.Task.Factory.StartNew(
                        new Action(
                            delegate
                            {
                                IUContainer.Resolve<Controller.ContentReader>().ReadAll();
                            }
                        )
                    ).ContinueWith(
                        delegate (Task lTask)
                        {
                            this.OnPropertyChanged("DataRows");
                        }
                    );
                }
            }
            catch (Exception ex)
            {
                // Shows the message to the user and also hands the exception to the global
                // handler.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex);
            }
        }

        /// <summary>
        /// Handles a save from the new-booking dialog.
        /// </summary>
        private void Create(object sender, EventArgs e)
        {
            try
            {
                EditRegularBooking lRegularBooking = (EditRegularBooking)sender;

                // A false result becomes an exception, so the catch below reports it like any
                // other failure and CheckAndWriteRegular is skipped.
                if (!IUContainer.Resolve<Controller.RegularBooking>().WriteNewRegular(lRegularBooking.EditBooking))
                {
                    throw new Exception(lng.GetValue("ManageCurrent", "SaveError", "Leider ist beim Speichern ein Fehler aufgetreten."));
                }

                // Prüfung auf Fälligkeit
                IUContainer.Resolve<Controller.RegularBooking>().CheckAndWriteRegular(ProgramInfo.CurrentUser, null);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex);
            }
            finally
            {
                // Runs whether or not the write succeeded, so the list is reloaded and read again
                // even after a failed save.
                System.Threading.Tasks.Task.Factory.StartNew(delegate
                {
                    IUContainer.Resolve<Controller.ContentReader>().ReadAll();
                }).ContinueWith(delegate (System.Threading.Tasks.Task tmpTask)
                {
                    this.OnPropertyChanged("DataRows");
                });
            }
        }

        /// <summary>
        /// Opens the edit dialog for the selected row, with a title chosen by the booking's kind.
        /// </summary>
        private void RowDoubleClick(object o)
        {
            if (SelectedDataRow == null)
            {
                return;
            }

            string lTitle = string.Empty;
            if (((RegularBooking)this.SelectedDataRow.RegularBooking).Kind == Booking.Expenditure)
            {
                lTitle = lng.GetValue("ManageCurrent", "EditCurrentExp", "Laufende Ausgabe bearbeiten");
            }
            else
            {
                lTitle = lng.GetValue("ManageCurrent", "EditCurrentRev", "Laufende Einnahme bearbeiten");
            }

            using (var lEdit = IUContainer.Resolve<EditRegularBooking>(new ParameterOverride("name", lTitle)))
            {
                // The dialog gets the booking as loaded from the data layer by user ID and booking
                // ID, not the row's in-memory instance.
                lEdit.Booking = IUContainer.Resolve<DataAccess.Main>().RegularBooking.GetSingleContent(ProgramInfo.CurrentUser.ID, this.SelectedDataRow.RegularBooking.ID);
                lEdit.CloseViewWithSave += Save;
                IUContainer.Resolve<WindowController>().ShowDialog(lEdit, null);
            }
        }

        /// <summary>
        /// Wraps each booking in a row object and keeps the input order. An empty list gives an
        /// empty result.
        /// </summary>
        private List<Control.RegularBookingDataRow> ToRegularBookingDataRowList(List<RegularBooking> items)
        {
            List<Control.RegularBookingDataRow> lRButtonDataRows = new List<Control.RegularBookingDataRow>();

            foreach (RegularBooking lItem in items)
            {
                lRButtonDataRows.Add(new Control.RegularBookingDataRow() { RegularBooking = lItem });
            }

            return lRButtonDataRows;
        }
    }
}
