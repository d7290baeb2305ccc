/*
 * Exposes a Command object's action, name and parameter as a bindable workspace-switch button with
 * an icon path and a selection flag. SetCommand must be assigned before Command, Name or Content
 * are read, since each of them dereferences the stored command.
 */
using Finanzmanager.Utilities.CustomTypes;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace Finanzmanager.ViewModel.Control
{
  /// <summary>
  /// ButtonKlasse, um zwischen Arbeitsbereich zu Wechseln.
  /// Solche Buttons kommen z.B. auf dem Dashboard und in der Einstellungsseite vor
  /// </summary>
  public class SwitchWorkspaceButton : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    private void OnPropertyChanged(string PropertyName)
    {
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        Application.Current.Dispatcher.BeginInvoke((Action)(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    private Command _Command;

    public Command SetCommand
    {
      set
      {
        this._Command = value;
      }
    }

    public ICommand Command
    {
      get
      {
        return _Command.Action;
      }
    }

    /// <summary>
    /// Returns this instance, so whatever reads Parameter gets the button itself, together with its
    /// current IsSelected state.
    /// </summary>
    public SwitchWorkspaceButton Parameter
    {
      get
      {
        return this;
      }
    }

    public string Name
    {
      get
      {
        return this._Command.Parameter.ToString();
      }
    }

    public string Content
    {
      get
      {
        return _Command.Name;
      }
    }

    public string Icon { get; set; } = string.Empty;

    private bool _IsSelected;

    public bool IsSelected
    {
      get
      {
        return _IsSelected;
      }
      // Raises IsSelected on every assignment, even when the value is unchanged.
      set
      {
        _IsSelected = value;
        OnPropertyChanged("IsSelected");
      }
    }
  }
}
