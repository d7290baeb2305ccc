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
            InitializeComponent();
        }

        private void Tags_InitializingNewItem(object sender, System.Windows.Controls.InitializingNewItemEventArgs e)
        {
            // The new row goes to the view model, which stores it on its first change.
            (DataContext as ViewModel.Window.ManageTags)?.AttachedCommands["AddingNewRow"].Execute(e.NewItem);
        }
    }
}
