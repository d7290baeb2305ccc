/*
 * Code-behind for a themed window that shows a password and lets the user copy it. The user can
 * reveal or hide the password field and copy the password text to the clipboard. The constructor
 * attaches both button handlers after InitializeComponent, because the named controls exist only
 * once the XAML has loaded.
 */
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.DocumentViewer.Reports.Native;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageAccounts.xaml
    /// </summary>
    public partial class ManageAccounts : ThemedWindow
    {
        public ManageAccounts()
        {
            InitializeComponent();
            BtnShowPassword.Click += BtnShowPassword_Click;
            BtnCopyToClipboard.Click += BtnCopyToClipboard_Click;
        }

        public void BtnShowPassword_Click(Object o, RoutedEventArgs e)
        {
            // Any state other than Hidden, including Collapsed, switches to Hidden. Hidden keeps
            // the control's layout space, so the surrounding controls do not move.
            if (PasswordBox.Visibility == Visibility.Hidden)
                PasswordBox.Visibility = Visibility.Visible;
            else
                PasswordBox.Visibility = Visibility.Hidden;
             
           
        }

        public void BtnCopyToClipboard_Click(Object sender, RoutedEventArgs e)
        {
            try
            {
                // Clipboard.SetText can throw, for example when another process holds the
                // clipboard. The message is shown to the user instead of letting the exception
                // escape the click handler.
                Clipboard.SetText(TxtPassword.Text);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            
        }
    }
}
