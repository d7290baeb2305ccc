/*
 * Converts an HTML colour string, such as "#FF0000" or a named colour, into a WPF colour through
 * System.Drawing.
 */
using System.Windows.Media;

namespace Finanzmanager.Classes.Functions.Converter
{
    public class HexCodeToColor
    {
        public static Color FromHTML(string HexCode)
        {
            System.Drawing.Color drawingColor = System.Drawing.ColorTranslator.FromHtml(HexCode);

            // All four channels, alpha included, are copied.
            return new Color()
            {
                A = drawingColor.A,
                B = drawingColor.B,
                R = drawingColor.R,
                G = drawingColor.G
            };
        }
    }
}
