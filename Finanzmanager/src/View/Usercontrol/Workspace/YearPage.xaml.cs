using DevExpress.Xpf.Ribbon;
using Finanzmanager.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Finanzmanager.View.Usercontrol.Workspace
{
    public partial class YearPage : WorkspaceBase
    {
        public YearPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Damit der SpinEdit hier trotzdem die Pfeile im gewünschten Stil anzeigt, wird das PopUp Loaded Event benötigt, 
        /// um manuell den SpinButtonStyle zu ändern
        /// </summary>
		private void PopupChangeView_Loaded(object sender, RoutedEventArgs e)
		{
            // FindName searches the popup's name scope; if the spin edit is not there, nothing is
            // changed.
            object SpinEditObject = ((Popup)sender).FindName("TrendlineThicknessSpin");
            if (SpinEditObject != null)
            {
                // Only the first actual button is restyled, so the spin button must stay first in
                // ActualButtons.
                if (SpinEditObject is DevExpress.Xpf.Editors.SpinEdit SpinEdit)
                {
                    ((DevExpress.Xpf.Editors.SpinButtonInfo)SpinEdit.ActualButtons[0]).SpinStyle = DevExpress.Xpf.Editors.SpinStyle.Horizontal;
                }
            }
		}

	}
}
