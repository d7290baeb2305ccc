/*
 * Wraps one RegularBooking so a grid row can bind to it, and raises PropertyChanged when the
 * wrapped object is replaced, not when its own values change.
 */
using Finanzmanager.Model;
using System;
using System.ComponentModel;
using System.Windows;

namespace Finanzmanager.ViewModel.Control
{
  /// <summary>
  /// One row of the recurring bookings grid; the columns bind through RegularBooking.
  /// </summary>
  public class RegularBookingDataRow : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    private void OnPropertyChanged(string PropertyName)
    {
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        // Off the UI thread, the notification is queued on the dispatcher and runs later, so
        // handlers always run on the UI thread.
        Application.Current.Dispatcher.BeginInvoke((Action)(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    private RegularBooking _RegularBooking;
    public RegularBooking RegularBooking
    {
      get
      {
        return _RegularBooking;
      }
      set
      {
        _RegularBooking = value;
        OnPropertyChanged("RegularBooking");
      }
    }
  }
}
