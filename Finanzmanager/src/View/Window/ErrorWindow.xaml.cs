/*
 * Code-behind for an error window whose details button animates the window height between 235 and
 * 560 over 145 ms. Each completed animation flips ExpandInfoArea, so clicks alternate between
 * expanding and collapsing. The exception tabs ignore input while the animation runs.
 */
using DevExpress.Xpf.Core;
using Finanzmanager.Classes.Helper.View;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for ErrorWindow.xaml
    /// </summary>
    public partial class ErrorWindow : ThemedWindow
    {
        private bool ExpandInfoArea { get; set; }

        private DoubleValueAnimation GridLengthAnimation { get; set; }

        public ErrorWindow()
        {
            InitializeComponent();

            this.Height = 235;
            ExpandInfoArea = true;
            GridLengthAnimation = new DoubleValueAnimation();
            BtnDetails.Click += BtnDetails_Click;
        }

        #region Events

        public void BtnDetails_Click(object sender, RoutedEventArgs e)
        {
            GridLengthAnimation.From = ExpandInfoArea ? 235 : 560;
            GridLengthAnimation.To = ExpandInfoArea ? 560 : 235;
            GridLengthAnimation.Duration = new Duration(new TimeSpan(0, 0, 0, 0, 145));       

            // The animation starts only when the information row's height differs from the target.
            if (!RowInformationArea.Height.Equals(GridLengthAnimation.To.Value))
            {
                GridLengthAnimation.Completed += GridLengthAnimation_Completed;

                ExceptionTabControl.IsHitTestVisible = false;
                BeginAnimation(HeightProperty, GridLengthAnimation);
            }
        }

        private void GridLengthAnimation_Completed(object Sender, EventArgs e)
        {
            ExceptionTabControl.IsHitTestVisible = true;
            // Detaching here keeps repeated clicks from stacking handlers, which would flip the
            // direction flag more than once per animation.
            GridLengthAnimation.Completed -= GridLengthAnimation_Completed;
            ExpandInfoArea = !ExpandInfoArea;
        }

        #endregion
    }
}
