/*
 * Describes one context menu entry: a command fixed at construction, a header, a tag, a name and
 * an icon path that is turned into an image when read.
 */
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Core.Native;
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Finanzmanager.ViewModel.Control
{
  public class ContextMenuItem
  {
    public ContextMenuItem(ICommand Command)
    {
      this.Command = Command;
    }

    public string Name { get; set; } = string.Empty;

    public string Icon { get; set; } = string.Empty;

    public ICommand Command { get; }

    public object Header { get; set; }

    public object Tag { get; set; }

    public ImageSource ImageSource
    {
      get
      {
        if (string.IsNullOrEmpty(this.Icon))
        {
          return null;
        }

        // Paths ending in .svg are read as absolute URIs and rendered at scale 1; other non-empty
        // paths load as relative-URI bitmaps. A new image is created on each read.
        if (this.Icon.EndsWith(".svg"))
        {
          dynamic svgImage = SvgImageHelper.CreateImage(new Uri(Icon, UriKind.Absolute));

          ImageSource source = WpfSvgRenderer.CreateImageSource(svgImage, 1d, null, null, true);
          return source;
        }

        return new BitmapImage(new Uri(Icon, UriKind.Relative));
      }
    }
  }
}
