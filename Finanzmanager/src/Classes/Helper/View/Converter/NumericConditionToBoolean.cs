/*
 * Tests a bound number against a condition written in the converter parameter, such as "-gte 100",
 * and returns a bool. The parameter must start with one of -eq, -lt, -gt, -lte, -gte or -nt, the
 * last meaning not equal. Missing, non-numeric or malformed input, and any exception, give false.
 */
using Finanzmanager.Utilities;
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Data;

namespace Finanzmanager.Classes.Helper.View.Converter
{
    public class NumericConditionToBoolean : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if(parameter == null || value == null || !Common.IsNumeric(value))
                    return false;

                string condition = parameter.ToString();

                // The optional e lets "-lte" and "-gte" match whole; matching is case-insensitive,
                // and the match is lower-cased before the switch.
                Regex operatorRegex = new Regex(@"^(-eq|-lt(e)?|-gt(e)?|-nt){1,1}", RegexOptions.IgnoreCase);
                Match match = operatorRegex.Match(condition);
                string operatorValue = string.Empty;

                if (match.Success)
                    operatorValue = match.Value;
                else
                    return false;


                // Takes the first number in the parameter. The operator's hyphen is not followed
                // by a digit, so "-gte 100" yields 100 and "-lt-5" yields -5. Parsing uses the
                // current culture.
                Regex numberRegex = new Regex(@"-?\d+((\.\d+)*)*(,\d*)?", RegexOptions.IgnoreCase);
                match = numberRegex.Match(condition);
                double compareValue = 0d;

                if (match.Success && Common.IsNumeric(match.Value))
                    compareValue = double.Parse(match.Value);
                else
                    return false;

                // Example: value 150 gives true with "-gte 100" and false with "-lt 100".
                switch (operatorValue.ToLower())
                {
                    case "-eq":
                        return System.Convert.ToDouble(value) == compareValue;
                    case "-lt":
                        return System.Convert.ToDouble(value) < compareValue;
                    case "-gt":
                        return System.Convert.ToDouble(value) > compareValue;
                    case "-lte":
                        return System.Convert.ToDouble(value) <= compareValue;
                    case "-gte":
                        return System.Convert.ToDouble(value) >= compareValue;
                    case "-nt":
                        return System.Convert.ToDouble(value) != compareValue;
                    default:
                        return false;
                }
            }
            catch
            {
                return false;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
