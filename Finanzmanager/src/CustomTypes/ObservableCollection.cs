using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;

namespace Finanzmanager.CustomTypes
{
    /// <summary>
    /// The WPF observable collection under the name the view models use; it is one, so it can be
    /// handed wherever a System.Collections.ObjectModel.ObservableCollection is expected. The view
    /// models fill it from worker threads, so its change notices are raised on the UI thread.
    /// </summary>
    public class ObservableCollection<T> : System.Collections.ObjectModel.ObservableCollection<T>
    {
        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e) => OnUIThread(() => base.OnCollectionChanged(e));

        protected override void OnPropertyChanged(PropertyChangedEventArgs e) => OnUIThread(() => base.OnPropertyChanged(e));

        private static void OnUIThread(System.Action Raise)
        {
            var lDispatcher = Application.Current?.Dispatcher;
            if (lDispatcher != null && !lDispatcher.CheckAccess())
                lDispatcher.Invoke(Raise);
            else
                Raise();
        }
    }
}
