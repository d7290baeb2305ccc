using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for Export.xaml
    /// </summary>
    public partial class Export : ThemedWindow
    {
        public Export()
        {
            InitializeComponent();
        }
    }
}
