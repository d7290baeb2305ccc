/*
 * Names one chart series and holds its ChartValue points.
 */
using System.Collections.Generic;

namespace Finanzmanager.ViewModel.Control
{
  public class LineChartSeries
  {
    public string Name { get; set; } = string.Empty;

    public List<ChartValue> Values { get; set; } = new List<ChartValue>();
  }
}
