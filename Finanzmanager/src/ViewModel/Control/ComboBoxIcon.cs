using DevExpress.Xpf.Core;
using DevExpress.Xpf.Core.Native;
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Finanzmanager.ViewModel.Control
{
  /// <summary>
  /// Die Klasse representiert ein Item in der ComboBox oder ImageComboBox, in der auch ein Icon hinzugefügt werden kann
  /// </summary>
  public class ComboBoxIcon
  {
    public int Id { get; set; }

    public string Icon { get; set; } = string.Empty;

    public Size Size { get; set; } = new Size(16, 16);

    /// <summary>
    /// Built anew on every read. Paths ending in ".svg" must be absolute URIs and are rendered at
    /// Size. Other paths are loaded as relative bitmap URIs. The check is case-sensitive, so ".SVG"
    /// takes the bitmap route.
    /// </summary>
    public ImageSource ImageSource
    {
      get
      {
        if (string.IsNullOrEmpty(this.Icon))
        {
          return null;
        }

        if (this.Icon.EndsWith(".svg"))
        {
          dynamic svgImage = SvgImageHelper.CreateImage(new Uri(Icon, UriKind.Absolute));

          ImageSource source = WpfSvgRenderer.CreateImageSource(svgImage, Size, null, null, true);

          return source;
        }

        return new BitmapImage(new Uri(Icon, UriKind.Relative));
      }
    }
  }
}
