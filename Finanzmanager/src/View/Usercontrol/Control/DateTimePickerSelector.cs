/*
 * Extends the DevExpress date-time picker selector so that entries outside a MinValue/MaxValue
 * range are marked fake as each item container is prepared. Both bounds are dependency properties
 * that default to the extreme DateTime values. A bound whose text equals a fixed date string is
 * ignored.
 */
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Utils;
using System;
using System.Windows;

namespace Finanzmanager.View.Usercontrol.Control
{
    #region Links
    //DefaultStyle
    //https://blogs.msdn.microsoft.com/scottec/2008/06/04/creating-a-control-with-a-default-style-in-silverlight-or-wpf/
    //WPF Control Library Project and how to use it
    //https://stackoverflow.com/questions/1642532/wpf-control-library-project-and-how-to-use-it
    #endregion

    //Original-Codes: 
    //https://github.com/DevExpress-Examples/how-to-emulate-a-windows-8-store-application-datepicker-control-e2830/tree/18.1.6%2B

    public class DateTimePickerSelector : DevExpress.Xpf.Editors.DateTimePickerSelector
    {
        private static readonly DependencyProperty MaxValueProperty =
            DependencyPropertyRegistrator.Register<DateTimePickerSelector, DateTime?>(nameof(MaxValue), DateTime.MaxValue);
        public DateTime? MaxValue
        {
            // A null stored value reads as default(DateTime), so .Value in
            // PrepareContainerForItemOverride always has a date.
            get { return (DateTime?)GetValue(MaxValueProperty) ?? default(DateTime); }
            set { SetValue(MaxValueProperty, value); }
        }

        private static readonly DependencyProperty MinValueProperty =
           DependencyPropertyRegistrator.Register<DateTimePickerSelector, DateTime?>(nameof(MinValue), DateTime.MinValue);
        public DateTime? MinValue
        {
            get { return (DateTime?)GetValue(MinValueProperty) ?? default(DateTime); }
            set { SetValue(MinValueProperty, value); }
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (item == null)
                return;
            // Items must be DateTimePickerData and containers DateTimePickerItem; any other types
            // make these casts throw.
            DateTimePickerData itemData = (DateTimePickerData)item;
            DateTimePickerItem itemElement = (DateTimePickerItem)element;
            if (IsValidDateValue(MaxValue.Value))
                itemElement.IsFake = itemElement.IsFake || (MaxValue.HasValue && itemData.Value > MaxValue.Value);

            if (IsValidDateValue(MinValue.Value))
                itemElement.IsFake = itemElement.IsFake || (MinValue.HasValue && itemData.Value < MinValue.Value);
        }

        private bool IsValidDateValue(object Value)
        {
            if (Value == null)
                return false;

            // Null and any value whose text equals this literal count as no bound, so that side
            // adds no limit.
            if (Value.ToString() == "01.01.0001 00:00:00")
                return false;

            return true;
        }
    }
}
