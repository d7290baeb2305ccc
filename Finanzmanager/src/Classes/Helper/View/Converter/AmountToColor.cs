/*
 * Picks a text brush from the sign of an amount: green for the favourable sign and red otherwise,
 * or black when the amount is missing, not numeric or conversion fails. The multi-binding form
 * takes the amount plus a flag that flips which sign counts as favourable. The single-value form
 * has no flag and uses dark red.
 */
using Finanzmanager.Utilities;
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Media;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class AmountToColor : IMultiValueConverter, IValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            SolidColorBrush brush = new SolidColorBrush(Colors.Black);
            
            try
            {
                if (values == null || values.Count() <= 0 || string.IsNullOrEmpty((values[0] ?? new object()).ToString()))
                    return brush;

                // A single-element array throws on values[1], and the catch then returns black.
                if(values[1] == null)
                    return brush;

                // Flag true: zero or below is green and above zero is red, so 50 shows red and -50
                // green.
                if (System.Convert.ToBoolean(values[1]))
                {
                    if (Common.IsNumeric(values[0]))
                    {
                        if (System.Convert.ToDecimal(values[0]) <= decimal.Zero)
                            brush = new SolidColorBrush(Colors.Green);
                        else
                            brush = new SolidColorBrush(Colors.Red);
                    }
                }
                else
                {
                    // Flag false: zero or above is green, so 50 shows green and -50 red.
                    if (Common.IsNumeric(values[0]))
                    {
                        if (System.Convert.ToDecimal(values[0]) >= decimal.Zero)
                            brush = new SolidColorBrush(Colors.Green);
                        else
                            brush = new SolidColorBrush(Colors.Red);
                    }
                }
                
                return brush;
            }
            catch
            {
                return brush;
            }
        }
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // Both forms are one-way; binding back throws.
            throw new Exception("Not supported!");
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // A null value, empty text or a non-numeric value gives black.
                if (value == null || string.IsNullOrEmpty((value ?? new object()).ToString()) || !Common.IsNumeric(value))
                    return new SolidColorBrush(Colors.Black);

                // Zero counts as non-negative and shows green.
                if (System.Convert.ToDecimal(value) >= decimal.Zero)
                    return new SolidColorBrush(Colors.Green);
                else
                    return new SolidColorBrush(Colors.DarkRed);
            }
            catch
            {
                return new SolidColorBrush(Colors.Black);
            }
        }
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new Exception("Not supported!");
        }
    }
}
