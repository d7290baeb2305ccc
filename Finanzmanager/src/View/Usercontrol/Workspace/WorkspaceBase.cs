/*
 * Base for workspace user controls that plays a fly-in animation and then tells the view model
 * that the view is ready. On Initialized, when no splash screen is active, the element named
 * UserControlMainGrid is made transparent and moved 40 units right, the starting state for the
 * UserControlFlyIn storyboard. On Loaded the storyboard runs, and its Completed handler calls
 * ExecuteWhenViewReady on a WorkspaceBase view model. While the splash screen is active, the view
 * model is notified straight away without any animation.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Controls;
using System.Windows.Threading;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.ViewModel.Usercontrol;
using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Usercontrol.Workspace
{
    public class WorkspaceBase : UserControl
    {
        public WorkspaceBase()
        {
            Initialized += WorkspaceBase_Initialized;
            Loaded += WorkspaceBase_Loaded;
        }

        private void WorkspaceBase_Initialized(object sender, EventArgs e)
        {
            ResetMainElementPosition();
        }

        private void WorkspaceBase_Loaded(object sender, RoutedEventArgs e)
        {
            if (!DXSplashScreen.IsActive) UserControl_Animation();
            else NotifyViewModelReadyState();
        }     
        
        private void NotifyViewModelReadyState()
        {
            if(DataContext != null) 
            {
                var _vm = DataContext as Finanzmanager.ViewModel.Usercontrol.WorkspaceBase;
                // A DataContext of any other type receives no notification.
                if (_vm != null) _vm.ExecuteWhenViewReady();
            }
        }

        #region AnimationHelper

        private void UserControl_Animation()
        {
            var StoryBoard = TryFindResource("UserControlFlyIn") as Storyboard;
            // Cloning the resource gives this control its own modifiable storyboard, so attaching
            // a handler does not touch the shared instance.
            StoryBoard = StoryBoard.Clone();

            EventHandler _Completed = null;
            // The handler removes itself after its first run, so the view model is notified once
            // per animation.
            _Completed = delegate
            {
                StoryBoard.Stop();
                NotifyViewModelReadyState();
                StoryBoard.Completed -= _Completed;
            };
            StoryBoard.Completed += _Completed;

            // Begin is queued at Send, the highest dispatcher priority, and runs without
            // interactive control.
            if (StoryBoard != null) Application.Current.Dispatcher.BeginInvoke((Action)(() => StoryBoard.Begin(this, false)), DispatcherPriority.Send);
        }

        private void ResetMainElementPosition()
        {
            if (!DXSplashScreen.IsActive)
            {
                // Only proceeds when Content is a DependencyObject and the search below finds a
                // FrameworkElement.
                if (Content == null || !(Content is DependencyObject)) return;

                var _MainGrid = Finanzmanager.Classes.Helper.View.VisualTreeHelper.FindVisualChild((DependencyObject)Content, "UserControlMainGrid");
                if (_MainGrid == null || !(_MainGrid is FrameworkElement)) return;

                var Element = (FrameworkElement)_MainGrid;
                Element.Opacity = 0;
                Element.RenderTransform = new TranslateTransform(40, 0);
            }
        }
        #endregion
    }
}
