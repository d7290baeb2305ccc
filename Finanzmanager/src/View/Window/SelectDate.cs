using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for SelectDate.xaml
    /// </summary>
    public partial class SelectDate : ThemedWindow
    {
        public SelectDate()
        {
            InitializeComponent();
        }
    }
}
