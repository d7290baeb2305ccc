/*
 * Holds two DevExpress date editor subclasses. ExtDatePicker re-runs the base picker's non-public
 * Initialize after every date change. WindowsStoreDatePicker records edit-value changes and, when
 * its popup closes, pushes the value to its binding source once.
 */
using DevExpress.Xpf.Editors;
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Finanzmanager.View.Usercontrol.Control
{
    public class ExtDatePicker : DevExpress.Xpf.Editors.DateTimePicker
    {
        protected override void OnDateTimeChanged()
        {
            base.OnDateTimeChanged();

            Type type = typeof(DevExpress.Xpf.Editors.DateTimePicker);
            // Looked up by name through reflection; if the DevExpress type has no such instance
            // method, the exception below is thrown on every date change.
            MethodInfo methodInfo = type.GetMethod("Initialize", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            if (methodInfo != null)
                methodInfo.Invoke(this, new object[] { });

            if (methodInfo == null)
                throw new System.NullReferenceException("Initialize - Method not found on WindowsStoreDatePicker!");
        }
    }
    public class WindowsStoreDatePicker : DevExpress.Xpf.Editors.DateEdit
    {
        private bool _EditValueChanged;
        public WindowsStoreDatePicker()
        {
            base.PopupClosed += WindowsStoreDatePicker_PopupClosed;
            base.EditValueChanged += WindowsStoreDatePicker_EditValueChanged;
            // Keeps the popup open when focus moves away, so closing the popup is the point where
            // the value is pushed.
            this.ClosePopupOnLostFocus = false;

            this.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("/Finanzmanager;component/View/Usercontrol/Control/WindowsStoreDatePicker/Theme/Generic.xaml", UriKind.RelativeOrAbsolute) });
        }

        private void WindowsStoreDatePicker_EditValueChanged(object sender, DevExpress.Xpf.Editors.EditValueChangedEventArgs e)
        {
            _EditValueChanged = true;
        }

        private void WindowsStoreDatePicker_PopupClosed(object sender, DevExpress.Xpf.Editors.ClosePopupEventArgs e)
        {
            // If nothing was edited since the last push, closing does nothing; the flag is cleared
            // after UpdateSource whether or not a binding exists.
            if (!_EditValueChanged)
            {
                return;
            }

            BindingExpression be = this.GetBindingExpression(BaseEdit.EditValueProperty);
            if (be != null)
            {
                be.UpdateSource();
            }
            _EditValueChanged = false;
        }
    }
}
