// Stand-in for the Visifire chart library (Visifire.Commons), which is not served here.
using System.Windows.Controls;

namespace Visifire.Commons
{
    /// <summary>Base of the chart elements (series, points, axes, titles ...): a plain WPF control.</summary>
    public class VisifireElement : Control
    {
    }
}
