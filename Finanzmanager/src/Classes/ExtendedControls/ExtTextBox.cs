/*
 * Turns a TextBox into one with a slide-out options panel. When the control loads, it looks up
 * named template parts and two storyboards, and it wires its click handlers only if all of them
 * exist. A click on the toggle border plays the slide-in storyboard on the slide control. A later
 * click in the text area plays slide-out, but only after slide-in has finished and set
 * OptionsShown. Loading also replaces a Default-mode binding on AcceptsTab with a TwoWay copy, so
 * that changes to AcceptsTab reach the binding source.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace Finanzmanager.Classes.ExtendedControls
{
    /// <summary>
    /// <para>An TextBox that has an additional settings section</para>
    /// </summary>
    public class ExtTextBox : TextBox
    {
        #region *** DependencyProperties ***

        /// <summary>
        /// DependencyProperty AcceptTabText
        /// </summary>
        private static readonly DependencyProperty AcceptTabTextProperty = DependencyProperty.Register("AcceptTabText", typeof(string), typeof(ExtTextBox), new FrameworkPropertyMetadata("Tab akzeptieren"));

        #endregion

        #region *** Constructor ***
        /// <summary>
        /// static constructor
        /// </summary>
        static ExtTextBox()
        {
            // create the style override and map it to this control, so that it uses its resource dictionary styles
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(ExtTextBox), new FrameworkPropertyMetadata(typeof(ExtTextBox)));
        }

        /// <summary>
        /// Subscribing to Loaded is needed because the template parts can only be found once the
        /// template has been applied. Merging the dictionary into this instance's Resources puts
        /// its keys on the path that TryFindResource searches.
        /// </summary>
        public ExtTextBox()
        {
            this.Loaded += new RoutedEventHandler(ExtTextBox_Loaded);

            // explicitly add the linked resource dictionary for this control
            Resources.MergedDictionaries.Add(new ResourceDictionary()
            {
                Source = new Uri("/Finanzmanager;component/Classes/Extended Controls/ExtTextBox/Themes/Generic.xaml", UriKind.RelativeOrAbsolute)
            });
        }

        #endregion

        #region *** public member ***

        /// <summary>
        /// Wraps the registered dependency property, whose default is the text given in its
        /// metadata, so it can be bound or styled like any other property.
        /// </summary>
        public string AcceptTabText
        {
            get
            {
                return GetValue(AcceptTabTextProperty).ToString();
            }
            set
            {
                SetValue(AcceptTabTextProperty, value);
            }
        }

        #endregion

        #region *** private member ***

        /// <summary>
        /// Plain field-backed flag, set only from the storyboard Completed handlers. It therefore
        /// changes when an animation ends, not at click time, and it gates the slide-out.
        /// </summary>
        private bool OptionsShown
        {
            set;
            get;
        }

        /// <summary>
        /// The lookup runs FindName again on every access. The cast throws if the named part has a
        /// different type.
        /// </summary>
        private Border OptionsToggleBorder
        {
            get
            {
                return (Border)Template.FindName("PART_BorderPath", this);
            }
        }

        private ContentControl OptionsSlideControl
        {
            get
            {
                return (ContentControl)Template.FindName("PART_SlideControl", this);
            }
        }

        /// <summary>
        /// Yields null if the key is missing or the resource is not a Storyboard, which the callers
        /// check before using it.
        /// </summary>
        private Storyboard OptionsSlideInStoryboard
        {
            get
            {
                return TryFindResource("SlideOptionsIn") as Storyboard;
            }
        }

        private Storyboard OptionsSlideOutStoryboard
        {
            get
            {
                return TryFindResource("SlideOptionsOut") as Storyboard;
            }
        }

        private ScrollViewer TextScrollViewer
        {
            get
            {
                return (ScrollViewer)Template.FindName("PART_ContentHost", this);
            }
        }

        #endregion

        #region *** event handler ***

        /// <summary>
        /// If any part or storyboard is missing, no handlers are attached and the control behaves
        /// like a plain TextBox.
        /// </summary>
        private void ExtTextBox_Loaded(object sender, RoutedEventArgs e)
        {
            if (TextScrollViewer == null)
                return;
            if (OptionsToggleBorder == null)
                return;
            if (OptionsSlideControl == null)
                return;
            if (OptionsSlideInStoryboard == null)
                return;
            if (OptionsSlideOutStoryboard == null)
                return;

            OptionsToggleBorder.MouseLeftButtonUp += OptionsToggleBorder_Clicked;
            // Preview (tunneling) is used so this runs before the inner text host handles the
            // mouse-up.
            TextScrollViewer.PreviewMouseLeftButtonUp += TextScrollViewer_Clicked;

            VerifyAcceptsTabBinding();
        }

        private void OptionsToggleBorder_Clicked(object o, MouseButtonEventArgs e)
        {
            try
            {
                // Marking the event handled stops the mouse-up from bubbling on to ancestor
                // elements.
                e.Handled = true;

                if (OptionsSlideInStoryboard == null)
                    return;

                // A clone is animated so the shared resource storyboard stays untouched. The
                // Completed handler unsubscribes itself, so each clone runs it once.
                Storyboard StoryBoard = OptionsSlideInStoryboard.Clone();
                EventHandler Completed = null;
                Completed = (lo, le) =>
                {
                    StoryBoard.Stop();
                    this.OptionsShown = true;
                    StoryBoard.Completed -= Completed;
                };
                StoryBoard.Completed += Completed;

                // Starting the storyboard is queued on the application dispatcher at Send, the
                // highest priority, instead of running inside the mouse handler.
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    StoryBoard.Begin(OptionsSlideControl, false);
                }), DispatcherPriority.Send, new object[0]);
            }
            catch (Exception) { }
        }

        /// <summary>
        ///     Animation fuer Toggle
        /// </summary>
        private void TextScrollViewer_Clicked(object o, EventArgs e)
        {
            try
            {
                if (OptionsSlideOutStoryboard == null || !OptionsShown)
                    return;

                // The click counts only when the element directly under the mouse is exactly an
                // ExtTextBox (not a subclass, because GetType is compared) or a FrameworkElement
                // whose logical Parent is null.
                if (Mouse.DirectlyOver != null)
                    if (Mouse.DirectlyOver.GetType() == typeof(ExtTextBox) || (Mouse.DirectlyOver is FrameworkElement && ((FrameworkElement)Mouse.DirectlyOver).Parent == null))
                    {
                        Storyboard StoryBoard = OptionsSlideOutStoryboard.Clone();
                        EventHandler Completed = null;
                        Completed = (lo, le) =>
                        {
                            StoryBoard.Stop();
                            this.OptionsShown = false;
                            StoryBoard.Completed -= Completed;
                        };
                        StoryBoard.Completed += Completed;

                        Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            StoryBoard.Begin(OptionsSlideControl, false);
                        }), DispatcherPriority.Send, new object[0]);
                    }
            }
            catch (Exception) { }
        }

        #endregion

        /// <summary>
        /// Only a binding left at BindingMode.Default is replaced, and explicit modes stay as they
        /// are. Any exception leaves the original binding in place.
        /// </summary>
        private void VerifyAcceptsTabBinding()
        {
            try
            {
                // Returns null when AcceptsTab is not bound, which skips the rebind.
                BindingExpression BindingBase = GetBindingExpression(TextBoxBase.AcceptsTabProperty);

                if (BindingBase != null && BindingBase.ParentBinding != null && BindingBase.ParentBinding.Mode == BindingMode.Default)
                {
                    Binding Binding = CloneBinding(BindingBase.ParentBinding);

                    if (Binding != null)
                    {
                        // The copy keeps Default from the source, so TwoWay is set here before the
                        // copy replaces the original.
                        Binding.Mode = BindingMode.TwoWay;
                        SetBinding(TextBoxBase.AcceptsTabProperty, Binding);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Only the members listed here, plus a non-null RelativeSource, Source or ElementName, carry over. A
        /// null result makes the caller keep the original binding.
        /// </summary>
        private Binding CloneBinding(Binding Source)
        {
            try
            {
                Binding Binding = new Binding()
                {
                    Mode = Source.Mode,
                    IsAsync = Source.IsAsync,
                    Path = Source.Path,
                    StringFormat = Source.StringFormat,
                    TargetNullValue = Source.TargetNullValue,
                    UpdateSourceExceptionFilter = Source.UpdateSourceExceptionFilter,
                    UpdateSourceTrigger = Source.UpdateSourceTrigger,
                    ValidatesOnDataErrors = Source.ValidatesOnDataErrors,
                    ValidatesOnExceptions = Source.ValidatesOnExceptions,
                    XPath = Source.XPath,
                    NotifyOnSourceUpdated = Source.NotifyOnSourceUpdated,
                    NotifyOnTargetUpdated = Source.NotifyOnTargetUpdated,
                    NotifyOnValidationError = Source.NotifyOnValidationError,
                    Converter = Source.Converter,
                    ConverterParameter = Source.ConverterParameter,
                    ConverterCulture = Source.ConverterCulture
                };

                // Only the source kinds that are present are assigned, since a Binding rejects
                // having more than one of RelativeSource, Source and ElementName. For example, an
                // original with only ElementName set gets only ElementName on the copy.
                if (Source.RelativeSource != null)
                    Binding.RelativeSource = Source.RelativeSource;

                if (Source.Source != null)
                    Binding.Source = Source.Source;

                if (Source.ElementName != null)
                    Binding.ElementName = Source.ElementName;

                return Binding;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
