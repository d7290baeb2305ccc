/*
 * Describes one choice button: an identifier, a display name, layout defaults (minimum height 28,
 * margin 5 on every side, no minimum width) and an optional callback that takes an object.
 */
using System;
using System.Windows;

namespace Finanzmanager.ViewModel.Control
{
  public class MultipleChoiceButton
  {
    public MultipleChoiceButton()
    {
    }

    public MultipleChoiceButton(object Identifier, string Name)
    {
      this.Identifier = Identifier;
      this.Name = Name;
    }

    /// <summary>
    /// Identifiert den Button eindeutig
    /// </summary>
    public object Identifier { get; set; }

    public string Name { get; set; } = string.Empty;

    public double MinHeight { get; set; } = 28;

    public double? MinWidth { get; set; }

    public Thickness Margin { get; set; } = new Thickness(5);

    public Action<object> IndividualCommand { get; set; }
  }
}
