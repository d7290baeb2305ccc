/*
 * Lets the user resize a content control by dragging the PART_Thumb from its template.
 * OnApplyTemplate hooks the thumb's drag events. Each drag step computes a clamped width, and for
 * the diagonal cursor a height as well. UpdateSizeProperty writes it to the bound data-context
 * property or to the control itself. The first arranged size stands in while Width or Height is
 * unset (NaN).
 */
using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Controls.Primitives;

namespace Finanzmanager.View.Usercontrol.Control
{
    public class ResizableContentControl : ContentControl
    {
        #region member
        private const int FILTER_POPUP_MAXSIZE = 10000;
        private const int FILTER_POPUP_MINSIZE = 50;
        /// <summary>
        /// HorizontalChange of the previous drag event; 0 means no earlier event in this drag.
        /// </summary>
        private double _HorizontalDragDeltaOldValue = 0; 
        /// <summary>
        /// Size from the first arrange pass; later passes do not update it.
        /// </summary>
        private Nullable<Size> _ArrangedSize = null;
        #endregion

        public ResizableContentControl()
            : base()
        {
            try
            {
                ResourceDictionary ResourceDictionarySource = new ResourceDictionary();
                ResourceDictionarySource.Source = new Uri("/Finanzmanager;component/View/Usercontrol/Control/ResizableContentControl/ResizableContentControlGeneric.xaml", UriKind.RelativeOrAbsolute);
                // Any failure while loading the dictionary is swallowed, leaving the control
                // without that template.
                this.Resources.MergedDictionaries.Add(ResourceDictionarySource);
            }
            catch (Exception)
            {}
        }

        #region Thumb-Event
        private void Thumb_DragDelta(object sender, DragDeltaEventArgs e)
        {
            var input = sender as Thumb;

            #region Modify Width
            // The thumb's cursor picks the mode: SizeWE changes only the width, SizeNWSE changes
            // width and height.
            if (input.Cursor.Equals(System.Windows.Input.Cursors.SizeWE)
                || input.Cursor.Equals(System.Windows.Input.Cursors.SizeNWSE))
            {
                // Only the difference from the previous event's HorizontalChange is added: with 10
                // and then 15, the second step adds 5. With Width NaN and an arranged width of
                // 300, a step of +20 gives 320. A result under 50 becomes 50, and one over 10000
                // becomes 10000.
                double neww = Math.Min(FILTER_POPUP_MAXSIZE, Math.Max(
                    (double.IsNaN(this.Width) ? (this._ArrangedSize.HasValue ? this._ArrangedSize.Value.Width : this.Width) : this.Width)
                    + (_HorizontalDragDeltaOldValue != 0 ? e.HorizontalChange - _HorizontalDragDeltaOldValue : e.HorizontalChange)
                    , FILTER_POPUP_MINSIZE));
                UpdateSizeProperty(ContentControl.WidthProperty, neww);
                _HorizontalDragDeltaOldValue = e.HorizontalChange;
            }
            #endregion

            #region Modify Height
            if (input.Cursor.Equals(System.Windows.Input.Cursors.SizeNWSE))
            {
                double newh = Math.Min(FILTER_POPUP_MAXSIZE, Math.Max(
                    (double.IsNaN(this.Height) ? (this._ArrangedSize.HasValue ? this._ArrangedSize.Value.Height : this.Height) : this.Height) + e.VerticalChange
                    , FILTER_POPUP_MINSIZE));
                UpdateSizeProperty(ContentControl.HeightProperty, newh);
            }
            #endregion
        }

        private void Thumb_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            _HorizontalDragDeltaOldValue = 0;
        }
        #endregion

        private void UpdateSizeProperty(DependencyProperty o, double v)
        {
            try
            {
                // When the size is bound, the value is written by reflection to the data-context
                // property named by the binding path, so the source holds the new size; a path
                // that is not a plain property name finds no property.
                var testExpression = this.GetBindingExpression(o);
                if (testExpression != null)
                {
                    var path = testExpression.ParentBinding.Path.Path;
                    var pi = this.DataContext.GetType().GetProperty(path);
                    if (pi != null)
                    {
                        pi.SetValue(this.DataContext, v, null);
                        return;
                    }
                }
            }
            catch (Exception)
            { }

            // Reached when there is no binding, no matching property, or an exception such as a
            // null DataContext or a property of another type; the size is then set on the control.
            if (o == ContentControl.WidthProperty)
                this.Width = v;
            else
                this.Height = v;
        }

        #region overrides
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            //Register Event Handler
            Thumb thumbControl = this.GetTemplateChild("PART_Thumb") as Thumb;
            if (thumbControl != null)
            {
                thumbControl.DragDelta += new DragDeltaEventHandler(Thumb_DragDelta);
                thumbControl.DragCompleted += new DragCompletedEventHandler(Thumb_DragCompleted);
            }
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            Size AD = base.ArrangeOverride(arrangeBounds);
            if (!_ArrangedSize.HasValue)
                _ArrangedSize = AD;
            return AD;
        }
        #endregion
    }
}
