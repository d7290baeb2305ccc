/*
 * Combines several bound booleans into one: AND by default, or OR when the parameter is "or" in
 * any letter case.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class MultiBooleanToBoolean : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                string mode = parameter != null && !string.IsNullOrEmpty(parameter.ToString()) && (string.Compare(parameter.ToString(), "or", true) == 0) ? "or" : "and";

                foreach (var entry in values)
                {
                    // A non-bool entry reached before the result is decided gives false in both
                    // modes.
                    if (!(entry is bool))
                        return false;

                    // OR stops at the first true, so [false, true] gives true; AND on the same
                    // values stops at the first false and gives false.
                    if(mode == "or")
                    {
                        if (!(bool)entry)
                            continue;

                        return true;
                    }

                    if (!(bool)entry)
                        return false;
                }

                // With no entries the result is true; in OR mode with all false it is false.
                return mode != "or" || values.Length == 0;
            }
            catch (Exception)
            {
                // Errors, such as a null values array, give false.
                return false;
            }
        }
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException("Not Implemented");
        }
    }
}
