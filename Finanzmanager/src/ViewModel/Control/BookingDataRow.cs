/*
 * Wraps one Booking as a bindable row with a nullable account balance and a highlight flag,
 * raising PropertyChanged on the application dispatcher thread. RefreshObject lets an existing row
 * take over another row's data in place.
 */
using Finanzmanager.Model;
using System;
using System.ComponentModel;
using System.Windows;

namespace Finanzmanager.ViewModel.Control
{
  public class BookingDataRow : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    private void OnPropertyChanged(string PropertyName)
    {
      // Calls from another thread are re-queued with BeginInvoke and return at once, so the event
      // reaches listeners later, on the dispatcher thread.
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        Application.Current.Dispatcher.BeginInvoke((Action)(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    private Booking _Booking;
    public Booking Booking
    {
      get
      {
        return _Booking;
      }
      set
      {
        _Booking = value;
        OnPropertyChanged("Booking");
        OnPropertyChanged("SolidColorBrush");
      }
    }

    private bool _IsHighlighted;
    private decimal? _BankAccountBalance;

    public decimal? BankAccountBalance
    {
      get
      {
        return _BankAccountBalance;
      }
      set
      {
        // Equal values, including null to null, raise no event.
        if (!_BankAccountBalance.Equals(value))
        {
          _BankAccountBalance = value;
          OnPropertyChanged("BankAccountBalance");
        }
      }
    }

    public bool IsHighlighted
    {
      get
      {
        return _IsHighlighted;
      }
      set
      {
        _IsHighlighted = value;
        OnPropertyChanged("IsHighlighted");
      }
    }

    /// <summary>
    /// Booking must already be non-null, because it is refreshed in place instead of replaced;
    /// since that bypasses the setter, "Booking" is raised by hand.
    /// </summary>
    public void RefreshObject(BookingDataRow BookingDataRow)
    {
      this.Booking.RefreshObject(BookingDataRow.Booking);
      this.BankAccountBalance = BookingDataRow.BankAccountBalance;
      this.OnPropertyChanged("Booking");
    }
  }
}
