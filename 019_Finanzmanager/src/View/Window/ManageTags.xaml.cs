using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for ManageTags.xaml
    /// </summary>
    public partial class ManageTags : ThemedWindow
    {
        public ManageTags()
        {
        }
    }
}
