/*
 * Holds a chart title's text, font size (default 12), weight and color; Color is write-only,
 * parsed from a string such as "Black", and read back only as a new SolidColorBrush.
 */
using System.Windows;
using System.Windows.Media;

namespace Finanzmanager.ViewModel.Control
{
  public class ChartTitle
  {
    public ChartTitle()
    {
      this.Color = "Black";
      this.FontWeight = FontWeights.Normal;
    }

    private Color _Color;

    public string Text { get; set; }

    public FontWeight FontWeight { get; set; } = FontWeights.Normal;

    public int FontSize { get; set; } = 12;

    public SolidColorBrush SolidColorBrush
    {
      get
      {
        return new SolidColorBrush(_Color);
      }
    }

    public string Color
    {
      set
      {
        object color = ColorConverter.ConvertFromString(value);
        this._Color = (Color)color;
      }
    }
  }
}
