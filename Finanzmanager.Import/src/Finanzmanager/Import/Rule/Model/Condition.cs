using System;
using System.ComponentModel;
using System.Globalization;

namespace Finanzmanager.Import.Rule.Model
{
    /// <summary>
    /// Bedingung einer Regel: vergleicht den Wert eines Buchungsfeldes (Field) über den Operator mit Value
    /// </summary>
    [Serializable]
    public class Condition : INotifyPropertyChanged
    {
        #region Implementation of INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Like DataFields, every change asks the owning rule to re-raise IsValid.
        /// </summary>
        private void OnPropertyChanged (string Name)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (Name));
            if (this.Rule != null)
                this.Rule.OnPropertyChanged ("IsValid");
        }
        #endregion

        #region Properties
        public Rule Rule { get; } = null;

        public ConditionField Field
        {
            get { return _Field; }
            set { _Field = value; OnPropertyChanged ("Field"); }
        }

        public ConditionOperator Operator
        {
            get { return _Operator; }
            set { _Operator = value; OnPropertyChanged ("Operator"); }
        }

        /// <summary>
        /// The value the booking field is compared with, as the user entered it.
        /// </summary>
        public object Value
        {
            get { return _Value; }
            set { _Value = value; OnPropertyChanged ("Value"); }
        }
        #endregion

        #region Member
        private ConditionField _Field;
        private ConditionOperator _Operator;
        private object _Value;
        #endregion

        #region Constructor
        public Condition (Rule Rule)
        {
            this.Rule = Rule;
        }
        #endregion

        #region Core
        /// <summary>
        /// Field, operator and value must all be set.
        /// </summary>
        internal bool IsValid ()
        {
            if (this.Field == null || this.Field.IsValid () == false) return false;
            if (this.Operator == null) return false;
            if (this.Value == null || string.IsNullOrEmpty (this.Value.ToString ())) return false;
            return true;
        }

        /// <summary>
        /// Compares the value of the booking field with Value. Text is compared ignoring case;
        /// numbers and dates are compared as such (dates by day), and a side that cannot be read
        /// as the field's type never matches. Contains and NotContains compare the text of both
        /// sides; ordering operators on a text field never match.
        /// </summary>
        public bool IsMatch (object Value)
        {
            if (this.IsValid () == false || Value == null) return false;

            var lValue = GetRuleCompareValue (Value);
            var lText = Convert.ToString (lValue, CultureInfo.CurrentCulture);
            var lConditionText = Convert.ToString (this.Value, CultureInfo.CurrentCulture);

            switch (this.Operator.Value)
            {
                case ConditionOperator.EOperator.Contains:
                    return lText.IndexOf (lConditionText, StringComparison.CurrentCultureIgnoreCase) >= 0;
                case ConditionOperator.EOperator.NotContains:
                    return lText.IndexOf (lConditionText, StringComparison.CurrentCultureIgnoreCase) < 0;
            }

            int? lCompare = Compare (lValue, lText, lConditionText);
            if (lCompare.HasValue == false) return false;

            switch (this.Operator.Value)
            {
                case ConditionOperator.EOperator.Equals:
                    return lCompare == 0;
                case ConditionOperator.EOperator.NotEquals:
                    return lCompare != 0;
            }

            if (this.Field.ValueType == ConditionField.EValueType.String) return false;

            switch (this.Operator.Value)
            {
                case ConditionOperator.EOperator.Greater:
                    return lCompare > 0;
                case ConditionOperator.EOperator.GreaterThanEqual:
                    return lCompare >= 0;
                case ConditionOperator.EOperator.Lower:
                    return lCompare < 0;
                case ConditionOperator.EOperator.LowerThanEqual:
                    return lCompare <= 0;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Booking value against condition value by the field's value type; null when either side
        /// is not of that type.
        /// </summary>
        private int? Compare (object Value, string Text, string ConditionText)
        {
            switch (this.Field.ValueType)
            {
                case ConditionField.EValueType.Number:
                    decimal lNumber, lConditionNumber;
                    if (!TryGetNumber (Value, out lNumber) || !TryGetNumber (ConditionText, out lConditionNumber)) return null;
                    return lNumber.CompareTo (lConditionNumber);

                case ConditionField.EValueType.Date:
                    DateTime lDate, lConditionDate;
                    if (!TryGetDate (Value, out lDate) || !TryGetDate (ConditionText, out lConditionDate)) return null;
                    return lDate.Date.CompareTo (lConditionDate.Date);

                default:
                    return string.Compare (Text, ConditionText, StringComparison.CurrentCultureIgnoreCase);
            }
        }

        private static bool TryGetNumber (object Value, out decimal Number)
        {
            if (Value is IConvertible && !(Value is string) && !(Value is DateTime))
            {
                Number = Convert.ToDecimal (Value);
                return true;
            }
            return decimal.TryParse (Convert.ToString (Value), NumberStyles.Number | NumberStyles.AllowCurrencySymbol, CultureInfo.CurrentCulture, out Number);
        }

        private static bool TryGetDate (object Value, out DateTime Date)
        {
            if (Value is DateTime)
            {
                Date = (DateTime)Value;
                return true;
            }
            return DateTime.TryParse (Convert.ToString (Value), CultureInfo.CurrentCulture, DateTimeStyles.None, out Date);
        }

        /// <summary>
        /// Model objects (category, bank account, user, tag) are compared by their
        /// GetRuleCompareValue, any other value as it is.
        /// </summary>
        private static object GetRuleCompareValue (object Value)
        {
            var lMethod = Value.GetType ().GetMethod ("GetRuleCompareValue", Type.EmptyTypes);
            return lMethod != null ? lMethod.Invoke (Value, null) ?? string.Empty : Value;
        }

        /// <summary>
        /// Adds field, operator and value in the same way as the other GetCustomHashCode methods.
        /// </summary>
        internal double GetCustomHashCode ()
        {
            double Hash = 0;
            if (this.Field != null)
                Hash += this.Field.GetCustomHashCode ();
            if (this.Operator != null)
                Hash += this.Operator.GetCustomHashCode ();
            if (this.Value != null)
            {
                foreach (var lChar in this.Value.ToString ())
                    Hash += lChar * 2009;
            }
            return Hash;
        }
        #endregion
    }
}
