using DevExpress.Xpf.Bars;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageVirtualFolders.xaml
    /// </summary>
    public partial class ManageVirtualFolders : DevExpress.Xpf.Core.ThemedWindow
    {
        public ManageVirtualFolders()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Moves focus to the name field after a toolbar click; a single immediate Focus call can
        /// be lost while the click is still being processed.
        /// </summary>
        private void BarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            // Doppeltes Thread starten, bei < 100 ms kommt es vor das der Focus verloren geht, stattdessen etwas warten
            Task.Factory.StartNew(() =>
            {
                // Ten attempts at 100 ms each keep the focus on the name field for about one
                // second after the click.
                int numTimesToTry = 0;
                while (numTimesToTry < 10)
                {
                    numTimesToTry++;
                    System.Threading.Thread.Sleep(100);
                    // Focus must be set on the UI thread, so each attempt is queued to the
                    // dispatcher from the background task.
                    Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        this.TxtName.Focus();
                    })
                    );
                }
            });
        }
    }
}
