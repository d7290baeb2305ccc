/*
 * Holds translated strings as a two-level map from group to name to text. Lookups fall back to a
 * default supplied by the caller, and writes create any missing group or entry. Replacing the
 * whole map raises a property-change notification on the UI dispatcher and then LanguageChanged
 * with the new map. SetValue edits the map in place and raises neither event.
 */
using System;
using System.Collections.Generic;

using Finanzmanager.Classes.Functions;
using Finanzmanager.Contracts.Repository;
using Finanzmanager.CustomTypes;
using System.ComponentModel;
using System.Windows;

namespace Finanzmanager.Repositories
{
  public class Language : IDisposable, ILngRepository, INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// Off the UI thread, BeginInvoke queues a re-entry of this same method. That call passes
    /// CheckAccess, so handlers are invoked on the dispatcher thread.
    /// </summary>
    private void OnPropertyChanged(string PropertyName)
    {
      if (!Application.Current.Dispatcher.CheckAccess())
      {
        Application.Current.Dispatcher.BeginInvoke(new Action(() => OnPropertyChanged(PropertyName)));
        return;
      }

      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    private bool disposedValue;

    public event EventHandler LanguageChanged;

    public Dictionary<string, Dictionary<string, string>> Dictionary
    {
      get
      {
        return _Container;
      }
      // Raises the property notification before LanguageChanged; both follow the swap, so handlers
      // already see the new map.
      set
      {
        _Container = value;
        OnPropertyChanged("Container");

        LanguageChanged?.Invoke(this, new Finanzmanager.CustomTypes.EventArgs(Dictionary));
      }
    }

    private Dictionary<string, Dictionary<string, string>> _Container = new Dictionary<string, Dictionary<string, string>>();

    /// <summary>
    /// Both levels must hold the key. If the group exists but the name is missing, DefaultContent
    /// is returned instead of throwing.
    /// </summary>
    public string GetValue(string Group, string Name, string DefaultContent)
    {
      if (Dictionary.ContainsKey(Group) && Dictionary[Group].ContainsKey(Name))
        return Dictionary[Group][Name];

      return DefaultContent;
    }

    /// <summary>
    /// Overwrites an existing entry, or creates the group with this single entry when the group is
    /// absent.
    /// </summary>
    public void SetValue(string Group, string Name, string Value)
    {
      if (Dictionary.ContainsKey(Group))
      {
        if (Dictionary[Group].ContainsKey(Name))
          Dictionary[Group][Name] = Value;
        else
          Dictionary[Group].Add(Name, Value);
      }
      else
        Dictionary.Add(Group, new Dictionary<string, string>()
        {
          { Name, Value }
        });
    }

    #region IDisposable Support
    /// <summary>
    /// disposedValue is set even when disposing is false, so any later call clears nothing.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (!disposedValue)
      {
        if (disposing)
          Dictionary.Clear();
      }

      disposedValue = true;
    }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    #endregion
  }
}
