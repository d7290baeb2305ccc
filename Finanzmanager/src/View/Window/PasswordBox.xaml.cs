using System.Windows.Input;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für PasswordBox.xaml
    /// </summary>
    public partial class PasswordBox : DevExpress.Xpf.Core.ThemedWindow
    {
        /// <summary>
        /// Contructor für die Passworteingabe
        /// </summary>
        public PasswordBox()
        {
            this.InitializeComponent();

            // The password field gets focus on load, so typing starts in it without a click.
            this.Loaded += new System.Windows.RoutedEventHandler(PasswortEingabe_Loaded);
            this.TxtPw.PreviewKeyDown += new KeyEventHandler(TxtPw_PreviewKeyDown);
            this.TxtPwReply.PreviewKeyDown += new KeyEventHandler(TxtPwReply_PreviewKeyDown);
        }

        /// <summary>
        ///  Set Focus into password field
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void PasswortEingabe_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            this.TxtPw.Focus();
        }

        /// <summary>
        /// Click event the return button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void TxtPw_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return)
            {
                // Return triggers the same command as the apply button; Command must be bound,
                // otherwise this throws.
                this.BtnApply.Command.Execute(BtnApply.CommandParameter);
                // Marking the key as handled keeps Return from also reaching the default button or
                // the text field.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Click event the return button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void TxtPwReply_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return)
            {
                // The repeat field behaves like the first password field, so Return applies the
                // dialog from either one.
                this.BtnApply.Command.Execute(BtnApply.CommandParameter);
                e.Handled = true;
            }
        }
    }
}
