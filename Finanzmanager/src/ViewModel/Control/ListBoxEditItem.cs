using System;
using System.ComponentModel;
using System.Windows;

namespace Finanzmanager.ViewModel.Control
{
  /// <summary>
  /// Die Klasse representiert ein Item in dem ListBoxEdit
  /// </summary>
  public class ListBoxEditItem : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Marshals notifications to the UI thread; calls from other threads return before the event
    /// fires.
    /// </summary>
    private void OnPropertyChanged(string PropertyName)
    {
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        Application.Current.Dispatcher.BeginInvoke((Action)(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    private bool _IsEnabled = true;
    public bool IsEnabled
    {
      get
      {
        return _IsEnabled;
      }
      set
      {
        // Disabling also clears IsSelected, so this setter never leaves a disabled item selected.
        // Enabling leaves IsSelected unchanged.
        if (!value.Equals(_IsEnabled))
        {
          _IsEnabled = value;
          OnPropertyChanged("IsEnabled");

          // Bei Disabled soll auch IsSelected auf False gesetzt werden
          if (!IsEnabled)
          {
            IsSelected = false;
          }
        }
      }
    }

    private string _Name = string.Empty;
    public string Name
    {
      get
      {
        return _Name;
      }
      set
      {
        // Wenn der Wert gleich ist, dann muss der Wert nicht gesetzt werden.
        if (!string.Equals(value, _Name))
        {
          _Name = value;
          OnPropertyChanged("Name");
        }
      }
    }

    private object _Tag;
    public dynamic Tag
    {
      get
      {
        return _Tag;
      }
      set
      {
        // Wenn der Wert gleich ist, dann muss der Wert nicht gesetzt werden.
        if (value == null || !value.Equals(_Tag))
        {
          _Tag = value;
          OnPropertyChanged("Tag");
        }
      }
    }

    private bool _IsSelected;

    public bool IsSelected
    {
      get
      {
        return _IsSelected;
      }
      set
      {
        // Wenn der Wert gleich ist, dann muss der Wert nicht gesetzt werden.
        if (!value.Equals(_IsSelected))
        {
          _IsSelected = value;
          OnPropertyChanged("IsSelected");
        }
      }
    }
  }
}
