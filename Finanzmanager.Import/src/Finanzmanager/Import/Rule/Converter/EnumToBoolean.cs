/*
 * Value converter that maps an enum value to a boolean, so that a group of radio buttons can be
 * bound to one enum property with each button naming its member in the converter parameter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Finanzmanager.Import.Rule.Converter
{
    public class EnumToBoolean : IValueConverter
	{
        public object Convert (object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // With no parameter there is no member to compare against, so the binding gets no
                // value.
                if (parameter == null)
                    return DependencyProperty.UnsetValue;

                if (Enum.IsDefined (value.GetType (), value) == false)
                    return DependencyProperty.UnsetValue;

                // The parameter is given as text and parsed into the enum type of the bound value.
                object paramvalue = Enum.Parse (value.GetType (), parameter.ToString ());
                return paramvalue.Equals (value);
            }
            catch
            {
                // Any exception, for example a null value or a parameter that names no member,
                // shows as unchecked.
                return false;
            }
        }


        /// <summary>
        /// A checked button returns the enum member named by the parameter; an unchecked one
        /// leaves the source as it is. A parse failure yields false.
        /// </summary>
        public object ConvertBack (object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (parameter == null)
                    return DependencyProperty.UnsetValue;

                if (Equals (value, false))
                    return Binding.DoNothing;

                return Enum.Parse (targetType, parameter.ToString ());
            }
            catch (Exception)
            {
                return false;
            }
        }

	}
}
