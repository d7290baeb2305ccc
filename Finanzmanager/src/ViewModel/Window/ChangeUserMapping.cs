/*
 * A dialog view model that assigns one chosen user to imported bookings and maps their bank
 * accounts onto that user's accounts. Setting UserToBeAssigned loads the user's accounts. Bookings
 * later added to Bookings have their account and offset account replaced by the user's account of
 * the same name, or cleared. Double-clicking a row opens an edit dialog. BtnOk validates marked
 * bookings and their offset bookings, stamps the user on them, writes them through the data access
 * layer and sets DialogResult before closing.
 */
using DevExpress.Data.Extensions;
using Finanzmanager.Classes;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;

namespace Finanzmanager.ViewModel.Window
{
  public class ChangeUserMapping : ViewModelBase
  {
    private User _UserToBeAssigned;
    private List<BankAccount> _BankAccounts = new List<BankAccount>();
    private ObservableCollection<ImportBooking> _Bookings = new ObservableCollection<ImportBooking>();

    public ChangeUserMapping(string name, Microsoft.Practices.Unity.IUnityContainer unityContainer)
      : base(name, unityContainer)
    {
      // Cancel is the default, so the dialog reports Ok only when BtnOk actually updated or
      // deleted something.
      this.DialogResult = WindowResults.Cancel;

      CreateCommands();
      Bookings = new ObservableCollection<ImportBooking>();

      RequestClose += OnRequestClose;
    }

    public WindowResults DialogResult { get; private set; }

    public ObservableCollection<ImportBooking> Bookings
    {
      get { return _Bookings; }
      set
      {
        // The handler is detached from the old collection before it is replaced, so the discarded
        // collection no longer drives Bookings_Changed. The new collection is subscribed only
        // after the property change is raised.
        if (Bookings != null)
          Bookings.CollectionChanged -= Bookings_Changed;

        _Bookings = value;
        this.OnPropertyChanged("Bookings");

        if (Bookings != null)
          Bookings.CollectionChanged += Bookings_Changed;
      }
    }

    public User UserToBeAssigned
    {
      get { return _UserToBeAssigned; }
      set
      {
        // The list is reset first, so a null user leaves an empty list rather than the previous
        // user's accounts. Set the user before adding bookings: with an empty list,
        // Bookings_Changed maps every account to null.
        this.BankAccounts = new List<BankAccount>();
        this._UserToBeAssigned = value;

        if (value != null)
          this.BankAccounts = this.IUContainer.Resolve<Main>().BankAccount.GetAll(value.ID);
      }
    }

    public List<BankAccount> BankAccounts
    {
      get { return _BankAccounts; }
      set { _BankAccounts = value; this.OnPropertyChanged("BankAccounts"); }
    }

    private void CreateCommands()
    {
      this.Commands.Clear();
      this.Commands.Add("BtnCancel", new Command("BtnCancel", this.lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(this.CommandFired, null)));
      this.Commands.Add("BtnOk", new Command("BtnOk", this.lng.GetValue("Global", "BtnOk", "Ok"), new RelayCommand(this.CommandFired, null)));

      // Row double-click is only enabled while ProgramInfo.BookingTemplates has at least one
      // entry.
      this.AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand() { ExecuteDelegate = RowDoubleClicked, CanExecuteDelegate = (x) => ProgramInfo.BookingTemplates.Count > 0 });
    }

    private void CommandFired(object Parameter)
    {
      if (Parameter == null)
        return;

      switch (Parameter.ToString())
      {
        case "BtnCancel":
          this.CloseView = true;
          break;
        case "BtnOk":

          List<ImportBooking> Bookings = new List<ImportBooking>();
          List<ImportBooking> BookingsToDelete = new List<ImportBooking>();
          // The first pass covers primary bookings: those marked ImportMe whose OffsetBookingID is
          // zero or negative.
          List<ImportBooking> BookingsToCheck = this.Bookings.ToList().FindAll(lBooking => lBooking.ImportMe == true && !(lBooking.OffsetBookingID > 0));

          foreach (ImportBooking Booking in BookingsToCheck)
            if (ValidateBooking(Booking))
              Bookings.Add(Booking);

          // The second pass considers an offset booking only if the booking it points to passed
          // the first pass. An offset booking that then fails validation is queued for deletion
          // rather than saved.
          foreach (ImportBooking Booking in this.Bookings.ToList().FindAll(lBooking => lBooking.IsOffsetBooking == true && lBooking.OffsetBookingID > 0))
            if (Bookings.Find(lBooking => lBooking.ID.Equals(Booking.OffsetBookingID)) != null)
              if (ValidateBooking(Booking))
                Bookings.Add(Booking);
              else
                BookingsToDelete.Add(Booking);

          Bookings.ForEach(lBooking => lBooking.User = this.UserToBeAssigned);

          using (var dA = this.IUContainer.Resolve<Main>())
          {
            foreach (ImportBooking Booking in Bookings)
              Booking.IsImported = dA.Booking.Update(Booking, string.Format("ID={0}", Booking.ID));
            if (Bookings.Count > 0)
              foreach (ImportBooking Booking in BookingsToDelete)
                dA.Booking.Delete(string.Format("ID={0}", Booking.ID));
          }


          // For example, three marked bookings that all fail validation leave both lists empty, so
          // the result is Cancel.
          this.DialogResult = Bookings.Count > 0 || BookingsToDelete.Count > 0 ? WindowResults.Ok : WindowResults.Cancel;
          
          this.CloseView = true;
          break;
      }
    }

    private void RowDoubleClicked(object o)
    {
      if (o == null || !(o is ImportBooking))
        return;
      
      EditItem((ImportBooking)o);
    }

    private bool EditItem(ImportBooking Booking)
    {
      try
      {
        var bookingWindow = this.IUContainer.Resolve<EditBooking>(new Microsoft.Practices.Unity.ParameterOverride("name", ""));
        bookingWindow.IsTitleEnabled = false;
        bookingWindow.Booking = Booking;
        bookingWindow.BankAccounts = this.BankAccounts;

        this.IUContainer.Resolve<WindowController>().ShowDialog(bookingWindow, null);
        
        // Only a confirmed edit marks the booking for import. The method returns true even when
        // the edit is cancelled, and false only after an exception.
        if (bookingWindow.DialogResult == WindowResults.Ok)
          Booking.ImportMe = true;

        return true;
      }
      catch (Exception ex)
      {
        App.ShowMsgBox(ex);
        App.GlobalExceptionHandler(Common.CreateNewException("Function [EditItem] Class [ImportFile]", ex), true);
        return false;
      }
    }

    private void OnRequestClose(object o, EventArgs e)
    {
      Bookings.CollectionChanged -= Bookings_Changed;
    }

    private void Bookings_Changed(object o, NotifyCollectionChangedEventArgs e)
    {
      if (e.Action == NotifyCollectionChangedAction.Add)
      {
        foreach (object Booking in e.NewItems)
        {
          if (Booking != null && Booking is ImportBooking)
          {
            ImportBooking fBooking = (ImportBooking)Booking;

            if (fBooking.BankAccount != null)
            {
              // If no account of the user matches by name, the offset account is cleared as well,
              // even when it has a match.
              fBooking.BankAccount = GetCorrespondingBankAccount(fBooking.BankAccount);
              if (fBooking.BankAccount == null)
                fBooking.OffsetBankAccount = null;
            }

            if (fBooking.OffsetBankAccount != null)
              fBooking.OffsetBankAccount = GetCorrespondingBankAccount(fBooking.OffsetBankAccount);
          }
        }
      }
    }

    /// <summary>
    /// Returns the first of the user's accounts whose name equals o.Name, compared
    /// case-insensitively under the current culture, or null if none matches.
    /// </summary>
    private BankAccount GetCorrespondingBankAccount(BankAccount o)
    {
      foreach (BankAccount Account in BankAccounts)
        if (string.Equals(Account.Name, o.Name, StringComparison.CurrentCultureIgnoreCase))
          return Account;

      return null;
    }

    /// <summary>
    /// Regular bookings are rejected. When both accounts are set, they must have different IDs. An
    /// offset booking with a positive OffsetBookingID also needs both accounts. Anything else
    /// passes, including a primary booking with no accounts.
    /// </summary>
    private bool ValidateBooking(ImportBooking Booking)
    {
      if (Booking.IsRegular)
        return false;

      if (Booking.BankAccount != null && Booking.OffsetBankAccount != null)
      {
        if (Booking.BankAccount.ID.Equals(Booking.OffsetBankAccount.ID))
          return false;
      }
      else
        if (Booking.IsOffsetBooking && Booking.OffsetBookingID > 0)
      {
        if (Booking.BankAccount == null || Booking.OffsetBankAccount == null)
          return false;
      }

      return true;
    }

    /// <summary>
    /// Value must be a Hashtable. A missing or null "BankAccount" or "OffsetBankAccount" entry
    /// clears that account on every listed ImportBooking, and other items are skipped. Any booking
    /// whose OffsetBookingID equals a listed booking's ID receives the same two accounts swapped,
    /// so the pair stays mirrored.
    /// </summary>
    public void ChangeMultipleBookings(List<Object> Bookings, Object Value)
    {
      if (Bookings == null || Value == null)
        return;

      if (!(Value is Hashtable))
        return;
      
      foreach (object importBooking in Bookings)
      {
        if (importBooking is ImportBooking)
        {
          ImportBooking Booking = (ImportBooking)importBooking;

          var newValues = (Hashtable)Value;
          var BankAccount = newValues["BankAccount"] != null ? (BankAccount)newValues["BankAccount"] : null;
          var OffsetBankAccount = newValues["OffsetBankAccount"] != null ? (BankAccount)newValues["OffsetBankAccount"] : null;

          Booking.BankAccount = BankAccount;
          Booking.OffsetBankAccount = OffsetBankAccount;

          var OffsetBooking = this.Bookings.ToList().Find(lBooking => lBooking.OffsetBookingID == Booking.ID);

          if (OffsetBooking != null)
          {
            // The index is looked up again by ID so the change is applied to the element held in
            // Bookings itself.
            int index = this.Bookings.FindIndex(lBookings => lBookings.ID == OffsetBooking.ID);
            this.Bookings[index].BankAccount = OffsetBankAccount;
            this.Bookings[index].OffsetBankAccount = BankAccount; 
          }
        }
      }
    }

  }
}
