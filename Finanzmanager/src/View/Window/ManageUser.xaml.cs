using Finanzmanager.Utilities;

using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageUser.xaml
    /// </summary>
    public partial class ManageUser : DevExpress.Xpf.Core.ThemedWindow
    {
        /// <summary>
        /// Constructor für die Userverwaltung
        /// </summary>
        public ManageUser()
        {
            InitializeComponent();
        }
    }
}
