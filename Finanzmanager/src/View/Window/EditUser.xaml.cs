/*
 * Code-behind for the user editing window; once the window has loaded, it puts keyboard focus on
 * the user name box.
 */
using DevExpress.Xpf.Core;
using System.Windows;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for EditUser.xaml
    /// </summary>
    public partial class EditUser : ThemedWindow
    {
        public EditUser()
        {
            InitializeComponent();
            Loaded += new RoutedEventHandler(EditUser_Loaded);
        }

        #region Events
        public void EditUser_Loaded(object sender, RoutedEventArgs e)
        {
            TxtUserName.Focus();
        }
        #endregion
    }
}
