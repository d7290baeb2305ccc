/*
 * Splash window driven through ISplashScreen, with which callers report progress, switch the bar
 * to indeterminate, replace the info text and toggle Topmost. Closing is deferred:
 * CloseSplashScreen starts the board storyboard, and the window closes itself when that storyboard
 * completes.
 */
namespace Finanzmanager.View.Window
{
    using System.Windows;
    using System;
    using DevExpress.Xpf.Core;

    public partial class SplashScreen : Window, ISplashScreen
    {
        #region # methods and functions
        public void Progress(double value)
        {
            // The maximum is fixed at 100, so value is read as a percentage, e.g. 25 fills a
            // quarter.
            DXSplashScreen.Progress(value, 100d);
        }

        public void CloseSplashScreen()
        {
            // Only starts the animation; Close runs later in OnAnimationCompleted.
            board.Begin(this);
        }

        public void SetProgressState(bool isIndeterminate)
        {
            progressBar.IsIndeterminate = isIndeterminate;
        }

        public void ChangeDisplayText(string Text)
        {
            Info.Text = Text;
        }

        public void ChangeTopMostState(bool State)
        {
            Topmost = State;
        }


        #endregion

        #region # construction and destruction
        public SplashScreen()
        {
            InitializeComponent();
            board.Completed += OnAnimationCompleted;

            // The year is taken once, when the window is constructed.
            Footer_Text.Text = "Copyright © 2009-" + DateTime.Now.Year.ToString();

            Topmost = true;
            //Loaded event needs to be implement after Topmost has been set true, otherwise it will not work
            Loaded += (object o, RoutedEventArgs e) =>
            {
                // Topmost is held only until the first load, so later windows can move in front of
                // the splash.
                Topmost = false;
            };
        }

        #endregion

        #region # private
        private void OnAnimationCompleted(object sender, System.EventArgs e)
        {
            // Detached before closing, so the handler runs once per completed animation.
            board.Completed -= OnAnimationCompleted;
            Close();
        }

        #endregion
    }
}
