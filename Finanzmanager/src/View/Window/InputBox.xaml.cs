#pragma warning disable 1591
#pragma warning disable 1587
#pragma warning disable 1573

using DevExpress.Xpf.Core;


using Finanzmanager.ViewModel;

using System.Windows;
using System.Windows.Input;



namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for InputBox.xaml
    /// </summary>
    public partial class InputBox : ThemedWindow
    {
        public InputBox()
        {
            InitializeComponent();
            Loaded += InputBox_Loaded;
            TxtEingabeBox.KeyUp += TxtEingabeBox_KeyUp;
        }

        public void TxtEingabeBox_KeyUp(object sender, KeyEventArgs e)
        {
            // Return only submits when the command allows it, and handling it prevents IsDefault
            // from running the command a second time.
            if (e.Key == Key.Return && BtnApply.Command.CanExecute(null))
            {
                e.Handled = true;
                // The bound CommandParameter is passed so the command receives the key it is
                // registered under; the text reaches the view model through the box's binding.
                BtnApply.Command.Execute(BtnApply.CommandParameter);
            }
        }

        public void InputBox_Loaded(object sender, RoutedEventArgs e)
        {
            TxtEingabeBox.Focus();
        }
    }
}
#pragma warning restore 1573
#pragma warning restore 1587
#pragma warning restore 1591
