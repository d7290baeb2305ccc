/*
 * Builds a lookup keyed 1 to 12, each key mapped to the text GetMonthName returns for that number,
 * and exposes it through Data.
 */
using System.Collections.Generic;
using static Finanzmanager.Classes.Functions.Common;

namespace Finanzmanager.ViewModel.Control
{
  public class ComboboxMonth
  {
    public IDictionary<byte, string> Data
    {
      get
      {
        return _Data;
      }
    }

    private readonly Dictionary<byte, string> _Data = new Dictionary<byte, string>();

    public ComboboxMonth()
    {
      for (byte i = 1; i <= 12; i++)
      {
        _Data.Add(i, GetMonthName(i));
      }
    }
  }
}
