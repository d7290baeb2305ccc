using Finanzmanager.Contracts.WindowController;
using Finanzmanager.ViewModel;
using System;
using System.Windows;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View
{
    /// <summary>
    /// Shows the window of a view model: the view of Finanzmanager.ViewModel.Window.X is
    /// Finanzmanager.View.Window.X. The view model becomes the window's DataContext and its Title
    /// the window title. A ViewModelBase closes its window through CloseView (RequestClose), and
    /// closing the window runs the view model's WindowClosingBehavior. Callers on another thread
    /// are served on the UI thread; ShowDialog returns when the window is closed.
    /// </summary>
    public class WindowController : IController
    {
        public bool? ShowDialog(object ViewModel, object Context = null)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
                return Application.Current.Dispatcher.Invoke(() => ShowDialog(ViewModel, Context));

            return CreateWindow(ViewModel, Context, true).ShowDialog();
        }

        public void ShowWindow(object ViewModel, object Context = null)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.Invoke(() => ShowWindow(ViewModel, Context));
                return;
            }

            CreateWindow(ViewModel, Context, false).Show();
        }

        public void ShowPopup(object ViewModel, object Context = null)
        {
            ShowWindow(ViewModel, Context);
        }

        /// <summary>
        /// The owner is the window passed as Context, else the visible main window.
        /// </summary>
        private Window CreateWindow(object ViewModel, object Context, bool IsDialog)
        {
            string lViewName = ViewModel.GetType().FullName.Replace(".ViewModel.", ".View.");
            Type lViewType = ViewModel.GetType().Assembly.GetType(lViewName);

            if (lViewType == null || !typeof(Window).IsAssignableFrom(lViewType))
                throw new InvalidOperationException(string.Format("There is no window [{0}] for the view model [{1}]!", lViewName, ViewModel.GetType().FullName));

            Window lWindow = (Window)Activator.CreateInstance(lViewType);
            lWindow.DataContext = ViewModel;
            lWindow.SetBinding(Window.TitleProperty, new Binding("Title"));

            Window lOwner = Context as Window ?? Application.Current.MainWindow;
            if (lOwner != null && lOwner != lWindow && lOwner.IsVisible)
                lWindow.Owner = lOwner;

            if (ViewModel is ViewModelBase lViewModel)
            {
                EventHandler lRequestClose = null;
                lRequestClose = (o, e) =>
                {
                    if (!lWindow.Dispatcher.CheckAccess()) { lWindow.Dispatcher.Invoke(() => lRequestClose(o, e)); return; }

                    lViewModel.RequestClose -= lRequestClose;
                    // A dialog hands the view model's result to ShowDialog; setting it closes the window.
                    if (IsDialog && lViewModel.ViewDialogResult.HasValue)
                        lWindow.DialogResult = lViewModel.ViewDialogResult;
                    else
                        lWindow.Close();
                };
                lViewModel.RequestClose += lRequestClose;

                lWindow.Closed += (o, e) =>
                {
                    lViewModel.RequestClose -= lRequestClose;
                    lViewModel.WindowClosingBehavior.Execute(null);
                };
            }

            return lWindow;
        }
    }
}
