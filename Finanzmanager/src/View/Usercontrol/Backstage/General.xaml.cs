/*
 * Opens hyperlinks on the page outside the application by passing the link text to Process.Start.
 */
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace Finanzmanager.View.Usercontrol.Backstage
{
    /// <summary>
    /// Interaktionslogik für General.xaml
    /// </summary>
    public partial class General : UserControl
    {
        public General()
        {
            InitializeComponent();
        }
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Only a non-empty URI is started; otherwise the event is left unhandled.
            if (e.Uri != null && !string.IsNullOrEmpty(e.Uri.OriginalString))
            {
                Process.Start(new ProcessStartInfo(e.Uri.OriginalString));
                e.Handled = true;
            }
        }
    }
}
