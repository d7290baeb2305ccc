/*
 * Holds one bindable summary entry for a grid: a value, a label, an optional format mask, a text
 * color and a count. Every setter raises PropertyChanged on the dispatcher thread. Setters also
 * raise dependent names (SolidColorBrush after Color, Value after Mask) so bound views read them
 * again.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace Finanzmanager.ViewModel.Control
{
  public class GridSummaryItem : INotifyPropertyChanged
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

    private string _Label = string.Empty;
    private string _Mask = string.Empty;

    public GridSummaryItem()
    {
      this.Color = System.Windows.Media.Colors.Black;
    }

    /// <summary>
    /// Both overloads chain to the parameterless constructor, so the color starts as black.
    /// </summary>
    public GridSummaryItem(object SummaryValue, string Label) : this()
    {
      this.Value = SummaryValue;
      this.Label = Label;
    }

    public GridSummaryItem(object SummaryValue, string Label, string Mask) : this()
    {
      this.Value = SummaryValue;
      this.Label = Label;
      this.Mask = Mask;
    }

    private Color _Color;
    public Color Color
    {
      get
      {
        return _Color;
      }
      set
      {
        _Color = value;
        OnPropertyChanged("Color");
        OnPropertyChanged("SolidColorBrush");
      }
    }

    /// <summary>
    /// Creates a new brush from Color on each read.
    /// </summary>
    public SolidColorBrush SolidColorBrush
    {
      get
      {
        return new SolidColorBrush(this.Color);
      }
    }

    private object _Value;

    public object Value
    {
      get
      {
        // With a mask, the stored value goes through string.Format; for example, mask "{0:N2}" and
        // 1234.5 give "1,234.50" under an English culture. Without a mask, the raw object is
        // returned.
        if (!string.IsNullOrEmpty(Mask))
        {
          return string.Format(Mask, this._Value);
        }
        return _Value;
      }
      set
      {
        _Value = value;
        OnPropertyChanged("Value");
      }
    }

    public string Mask
    {
      get
      {
        return _Mask;
      }
      set
      {
        _Mask = value;
        OnPropertyChanged("Mask");
        OnPropertyChanged("Value");
      }
    }

    public string Label
    {
      get
      {
        return _Label;
      }
      set
      {
        _Label = value;
        OnPropertyChanged("Label");
      }
    }

    private int _ValueCount;
    public int ValueCount
    {
      get
      {
        return _ValueCount;
      }
      set
      {
        _ValueCount = value;
        OnPropertyChanged("ValueCount");
      }
    }
  }
}
