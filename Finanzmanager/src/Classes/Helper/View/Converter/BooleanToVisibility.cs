/*
 * Maps booleans to Visibility for WPF bindings. The converter parameter is read as text: a leading
 * "-nt" inverts the value, and "Collapsed" anywhere in it chooses Collapsed instead of Hidden for
 * the invisible state. The single-value form honours both options. The multi-binding form shows
 * Visible only when every value is a true bool and uses the parameter only to choose Collapsed.
 */
using Finanzmanager.Utilities;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class BooleanToVisibility : IValueConverter, IMultiValueConverter
    {
        /// <summary>
        /// Convert to Visibility
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // A null value is hidden, whatever the parameter says.
                if (value == null)
                    return Visibility.Hidden;

                if (parameter != null)
                {
                    System.Text.RegularExpressions.Regex notRegex = new System.Text.RegularExpressions.Regex(@"^((-nt)){1,1}", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    // Matched case-insensitively at the start only, so "-NT" inverts but
                    // "Collapsed-nt" does not.
                    bool notBool = notRegex.Match(parameter.ToString()).Success;

                    System.Text.RegularExpressions.Regex collapsedRegex = new System.Text.RegularExpressions.Regex(@"^(.*(Collapsed)){1,1}", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    // Example: with parameter "-ntCollapsed", true gives Collapsed and false gives
                    // Visible.
                    if (collapsedRegex.Match(parameter.ToString()).Success)
                    {
                        if (notBool)
                            return System.Convert.ToBoolean(value) == false ? Visibility.Visible : Visibility.Collapsed;

                        return System.Convert.ToBoolean(value) == true ? Visibility.Visible : Visibility.Collapsed;
                    }
                    else
                    {
                        if (notBool)
                            return System.Convert.ToBoolean(value) == false ? Visibility.Visible : Visibility.Hidden;

                        return System.Convert.ToBoolean(value) == true ? Visibility.Visible : Visibility.Hidden;
                    }
                }
                else
                {
                    // Convert.ToBoolean also accepts the strings "True"/"False" and numbers, where
                    // nonzero is true; other values throw, and the catch rethrows them as a new
                    // exception.
                    return System.Convert.ToBoolean(value) == true ? Visibility.Visible : Visibility.Hidden;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error in function [boolean to visibility -> convert]!", ex));
            }
        }
        /// <summary>
        /// Convert back to Boolean
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
                return false;

            // Only Hidden gives false; Visible and Collapsed give true, and the parameter, "-nt"
            // included, is ignored here.
            return (Visibility)value == Visibility.Hidden ? false : true;
        }
        /// <summary>
        /// Convert Multibinding to Visibility
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                bool allTrue = true;
                bool enableCollapsed = false;

                // A missing or empty parameter keeps Hidden as the invisible state.
                if (parameter != null && !string.IsNullOrEmpty(parameter.ToString()))
                {
                    System.Text.RegularExpressions.Regex notRegex = new System.Text.RegularExpressions.Regex(@"^((-nt)){1,1}", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    bool notBool = notRegex.Match(parameter.ToString()).Success;

                    System.Text.RegularExpressions.Regex collapsedRegex = new System.Text.RegularExpressions.Regex(@"^(.*(Collapsed)){1,1}", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    enableCollapsed = collapsedRegex.Match(parameter.ToString()).Success;
                }

                // The first non-bool or false entry sets allTrue to false and ends the loop, so an
                // empty values array gives Visible.
                foreach (var entry in values)
                {
                    if (!allTrue)
                        break;

                    if (!(entry is bool))
                    {
                        allTrue = false;
                        break;
                    }

                    if (!(bool)entry)
                    {
                        allTrue = false;
                        continue;
                    }
                }

                if (allTrue)
                    return Visibility.Visible;

                // Example: true and false with parameter "Collapsed" give Collapsed; without a
                // parameter they give Hidden.
                return enableCollapsed ? Visibility.Collapsed : Visibility.Hidden;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Not Supported
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException("Not supported!");
        }
    }
}
