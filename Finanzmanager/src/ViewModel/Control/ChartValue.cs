/*
 * Holds one chart data point: X and Y values for two value pairs, label and tooltip texts, and
 * untyped Series, Data and Tag slots. The label getters fall back to the currency-formatted Y
 * value when no text is set, unless EmptyLabelTextAllowed is true, and the copy constructor copies
 * each property into a new instance.
 */
using static Finanzmanager.Utilities.Common;

namespace Finanzmanager.ViewModel.Control
{
  public class ChartValue
  {
    public string Name { get; set; } = string.Empty;

    public string ToolTipText { get; set; } = string.Empty;

    public string ToolTipText2 { get; set; } = string.Empty;

    public ChartValue()
    {
    }

    /// <summary>
    /// Object-typed members such as XValue, Data and Tag end up referring to the same objects as
    /// the source. YLabelText and Y2LabelText are read through their getters, so a currency
    /// fallback becomes fixed text in the copy.
    /// </summary>
    public ChartValue(ChartValue ChartValue)
    {
      this.AxisXLabel = ChartValue.AxisXLabel;
      this.Data = ChartValue.Data;
      this.EmptyLabelTextAllowed = ChartValue.EmptyLabelTextAllowed;
      this.Name = ChartValue.Name;
      this.Series = ChartValue.Series;
      this.Tag = ChartValue.Tag;
      this.ToolTipText = ChartValue.ToolTipText;
      this.ToolTipText2 = ChartValue.ToolTipText2;
      this.X2Value = ChartValue.X2Value;
      this.XValue = ChartValue.XValue;
      this.Y2LabelText = ChartValue.Y2LabelText;
      this.Y2Value = ChartValue.Y2Value;
      this.YLabelText = ChartValue.YLabelText;
      this.YValue = ChartValue.YValue;
    }

    /// <summary>
    /// Wenn YValue eine Zahl ist und nicht auf 0 steht.
    /// </summary>
    public bool IsYValueNotZero
    {
      get
      {
        // YValue 0 gives false; for any other value, IsNumeric decides.
        if (!IsNumeric(this.YValue) || (decimal)this.YValue == 0)
        {
          return false;
        }

        return true;
      }
    }

    /// <summary>
    /// Wenn Y2Value eine Zahl ist und nicht auf 0 steht.
    /// </summary>
    public bool IsY2ValueNotZero
    {
      get
      {
        if (!IsNumeric(this.Y2Value) || (decimal)this.Y2Value == 0)
        {
          return false;
        }

        return true;
      }
    }

    public object XValue { get; set; }

    public decimal YValue { get; set; }

    public object X2Value { get; set; }

    public decimal Y2Value { get; set; }

    public object AxisXLabel { get; set; }

    public object Tag { get; set; }

    private string _YLabelText = string.Empty;

    /// <summary>
    /// YLabelText ist der im Diagramm angezeigte Text neben dem Balken
    /// </summary>
    /// <value>The y label text.</value>
    public string YLabelText
    {
      get
      {
        // For example, with no text set, EmptyLabelTextAllowed false and YValue 1234.5, the label
        // is FormatCurrency(1234.5); assigning an empty string gives the same fallback.
        if (string.IsNullOrEmpty(_YLabelText) && !EmptyLabelTextAllowed)
        {
          return Finanzmanager.Utilities.Common.FormatCurrency(this.YValue);
        }

        return this._YLabelText;
      }
      set
      {
        this._YLabelText = value;
      }
    }

    private string _Y2LabelText = string.Empty;

    /// <summary>
    /// Y2LabelText ist der im Diagramm angezeigte Text neben dem Balken
    /// </summary>
    /// <value>The y2 label text.</value>
    public string Y2LabelText
    {
      get
      {
        if (string.IsNullOrEmpty(_Y2LabelText) && !EmptyLabelTextAllowed)
        {
          return Finanzmanager.Utilities.Common.FormatCurrency(this.Y2Value);
        }

        return this._Y2LabelText;
      }
      set
      {
        this._Y2LabelText = value;
      }
    }

    /// <summary>
    /// Defaults to false, so empty label texts are replaced by the formatted Y values.
    /// </summary>
    public bool EmptyLabelTextAllowed { get; set; }

    public object Series { get; set; }

    public object Data { get; set; }
  }
}
