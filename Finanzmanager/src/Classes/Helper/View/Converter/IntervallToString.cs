/*
 * Builds the label for an interval from three bound values: the interval key, a view model that
 * supplies localized texts through lng, and a flag.
 */
using Finanzmanager.Model;
using Finanzmanager.ViewModel;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class IntervallToString : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                ViewModelBase vm_ViewModelBase = ((ViewModelBase)values[1]);
                // UnsetValue means the flag binding has no value yet, so the label is empty.
                if (values[2] == DependencyProperty.UnsetValue)
                    return string.Empty;

                // A false flag shows the individual-date text instead of the interval's name.
                if (values[2] is bool && !System.Convert.ToBoolean(values[2]))
                    return vm_ViewModelBase.lng.GetValue("ManageCurrent", "IndividualDate", "individuelles Datum");

                return vm_ViewModelBase.lng.GetValue("IntervallTypes", values[0].ToString(), "Error");
            }
            catch (Exception ex)
            {
                // Failures show up as text in the bound control instead of propagating.
                return string.Format("Error: {0}", ex.Message);
            }
        }
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new Exception("ConvertBack is not Supported by [IntervallToString]");
        }
    }
}
