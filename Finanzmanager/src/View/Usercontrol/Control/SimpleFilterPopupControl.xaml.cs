/*
 * Shows a filter image and opens a popup when the image is clicked. VerifyFilterImageState sets
 * the image's visibility from the bindable IsVisible flag, from hover over the image or the popup,
 * and from whether the popup is open. It runs again on IsVisible changes, pointer enter and leave,
 * and popup close. Until Loaded fires it does nothing.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;

namespace Finanzmanager.View.Usercontrol.Control
{
    /// <summary>
    /// Interaktionslogik für SimpleFilterPopupControl.xaml
    /// </summary>
    public partial class SimpleFilterPopupControl : UserControl
    {
        #region Properties
        /// <summary>
        /// Binds two-way by default; the CLR property below shadows the IsVisible inherited from
        /// UIElement.
        /// </summary>
        private static DependencyProperty IsVisibleProperty = DependencyProperty.Register("IsVisible",
            typeof(bool),
            typeof(SimpleFilterPopupControl),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault | FrameworkPropertyMetadataOptions.Journal,
                new PropertyChangedCallback(IsVisible_Changed)));
        public bool IsVisible
        {
            get { return Convert.ToBoolean(GetValue(IsVisibleProperty)); }
            // Setting through the CLR property refreshes the image directly, as well as through
            // the change callback.
            set { SetValue(IsVisibleProperty, value); VerifyFilterImageState(); }
        }
        private static void IsVisible_Changed(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is SimpleFilterPopupControl))
                return;

            SimpleFilterPopupControl sfp = (SimpleFilterPopupControl)d;
            // Inside the callback the stored value is already the new one, so the getter usually
            // matches and the else branch refreshes the image. This is how binding changes, which
            // bypass the CLR setter, reach the image.
            if (sfp.IsVisible != Convert.ToBoolean(e.NewValue))
                sfp.IsVisible = Convert.ToBoolean(e.NewValue);
            else
                sfp.VerifyFilterImageState();
        }
        #endregion

        #region member
        /// <summary>
        /// At OnLoad the FilterImage should be invisible
        /// </summary>
        private bool _OnLoad = true;
        #endregion

        #region initialize
        public SimpleFilterPopupControl()
        {
            InitializeComponent();
            this.Loaded += SimpleFilterPopupControl_Loaded;

            this.FilterPiePopup.Closed += FilterPiePopup_Closed;
            this.FilterPieImage.MouseLeftButtonUp += FilterPieImage_MouseLeftButtonUp;
        }
        #endregion

        #region event
        private void VerifyFilterImageState()
        {
            if (_OnLoad)
            {
                return;
            }

            // Visible when flagged, when image or popup is hovered, or while the popup is open;
            // otherwise Hidden, which keeps the image's layout space.
            if (IsVisible)
            {
                FilterPieImage.Visibility = Visibility.Visible;
                return;
            }

            if (FilterPieImage.IsMouseOver)
            {
                FilterPieImage.Visibility = Visibility.Visible;
                return;
            }

            if (FilterPiePopup.IsMouseOver)
            {
                FilterPieImage.Visibility = Visibility.Visible;
                return;
            }

            if (FilterPiePopup.IsOpen)
            {
                FilterPieImage.Visibility = Visibility.Visible;
                return;
            }

            FilterPieImage.Visibility = Visibility.Hidden;
        }


        private void FilterPieImage_MouseEnter(object sender, MouseEventArgs e)
        {
            VerifyFilterImageState();
        }

        private void FilterPieImage_MouseLeave(object sender, MouseEventArgs e)
        {
            VerifyFilterImageState();
        }

        public void FilterPiePopup_Closed(object sender, System.EventArgs e)
        {
            VerifyFilterImageState();
        }

        public void FilterPieImage_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            FilterPiePopup.IsOpen = true;
            TreeViewCategories.InvalidateVisual();
        }

        public void SimpleFilterPopupControl_Loaded(object sender, RoutedEventArgs e)
        {
            // From here on, visibility checks take effect; before Loaded, IsVisible changes leave
            // the image as declared.
            _OnLoad = false;
        }
        #endregion
    }
}
