/*
 * Joins the items of a list into one text, one item per line, for display through a binding.
 */
using Finanzmanager.Utilities;
using System;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class ListToString : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if(value == null)
                return string.Empty;

            // Anything that is not an IList, such as a plain IEnumerable, gives an empty string.
            if(!(value is IList))
                return string.Empty;
            else
            {
                string result = string.Empty;

                foreach (var item in (IList)value)
                {
                    if(parameter != null)
                    {
                        // The parameter names a property that is read by reflection. Items without
                        // that property fall back to ToString, and items whose property is null
                        // are skipped. A null item throws, since nothing here catches it.
                        PropertyInfo property = item.GetType().GetProperty(parameter.ToString());

                        if(property != null)
                        {
                            var propertyValue = property.GetValue(item);

                            if(propertyValue != null)
                                result += propertyValue + Environment.NewLine;
                        }
                        else
                            result += item.ToString() + Environment.NewLine;
                    }
                    else
                        result += item.ToString() + Environment.NewLine;
                }

                // TrimEnd removes the final line break; e.g. names "Rent" and "Food" give "Rent",
                // a newline, "Food".
                return result.TrimEnd();
            }
        }
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
