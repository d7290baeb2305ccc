/*
 * A WPF window that is its own DataContext and exposes two text properties that raise
 * PropertyChanged, so bindings in its XAML refresh when callers set them. Change notifications and
 * Close are both moved onto the application dispatcher when called from another thread, so
 * background work can update and close the window. Those marshalled calls are queued with
 * BeginInvoke and run later on the UI thread. Without an owner, the window starts centred on the
 * screen.
 */
using System.Windows;
using System.ComponentModel;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for BusyIndicator.xaml
    /// </summary>
    public partial class BusyIndicator : System.Windows.Window, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string PropertyName)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                // This is queued rather than run synchronously, so the calling thread does not
                // wait, and the event fires on the UI thread after the caller has returned.
                Application.Current.Dispatcher.BeginInvoke((System.Action)(() => OnPropertyChanged(PropertyName)));
                return;
            };

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
        }

        #region ...IndicatorText...

        public string BusyIndicatorText
        {
            set
            {
                _BusyIndicatorText = value;
                OnPropertyChanged("BusyIndicatorText");
            }
            get { return _BusyIndicatorText; }
        }

        #endregion

        #region ...IndicatorAdditionText...

        public string BusyIndicatorAdditionalInfoText
        {
            set
            {
                _BusyIndicatorAdditionalInfoText = value;
                OnPropertyChanged("BusyIndicatorAdditionalInfoText");
            }
            get { return _BusyIndicatorAdditionalInfoText; }
        }

        #endregion

        private string _BusyIndicatorAdditionalInfoText = "";
        private string _BusyIndicatorText = "";

        public BusyIndicator(System.Windows.Window Owner)
        {
            InitializeComponent();
            // Binding to itself lets the XAML read BusyIndicatorText and
            // BusyIndicatorAdditionalInfoText directly.
            DataContext = this;
            this.Owner = Owner;

            if (this.Owner == null)
            {
                WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
            }
        }

        public BusyIndicator():this(null)
        {
        }

        /// <summary>
        /// This member hides Window.Close rather than overriding it, so the thread check runs only
        /// when the call goes through a BusyIndicator reference.
        /// </summary>
        public void Close()
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.BeginInvoke((System.Action)(() => Close()));
                return;
            };
            base.Close();
        }
    }
}
