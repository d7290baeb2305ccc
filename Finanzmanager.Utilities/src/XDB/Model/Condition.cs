/*
 * Holds one condition of a rule, made of a field, an operator and a compare value, and decides
 * whether a given value meets it. IsMatch picks the check from Operator. Each check first turns
 * the incoming value into a compare value with GetRuleCompareValue. It then uses
 * VerifyConditionValueType to make sure both sides fit the field's value type, and compares them
 * as text, as a calendar day or as a double. Text fields support only Equal and NotEqual. Value
 * and Operator are set by callers after construction, and Field can also be replaced.
 */
using System;

namespace Finanzmanager.Utilities.XDB.Model
{
    /// <summary>
    /// Bedingung
    /// </summary>
    internal class Condition
    {
        #region Constructor

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="Rule"></param>
        public Condition(Rule Rule)
        {
            this.Rule = Rule;

            // Each instance gets a new Guid, so two conditions with the same field, operator and
            // value still differ by Guid.
            Guid = Guid.NewGuid();

            Field = new ConditionField();
        }

        #endregion


        #region Properties

        /// <summary>
        /// GUID
        /// </summary>
        internal Guid Guid { get; }

        /// <summary>
        /// Regel
        /// </summary>
        public Rule Rule { get; }

        /// <summary>
        /// Feld
        /// </summary>
        public ConditionField Field { get; set; } = new ConditionField();

        /// <summary>
        /// Value
        /// </summary>
        public dynamic Value { get; set; }

        /// <summary>
        /// Operator
        /// </summary>
        public ConditionOperator Operator { get; set; }

        #endregion


        #region Functions

        /// <summary>
        /// Überprüft ob das Übergebene Value auf die Condition zutrifft
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        internal bool IsMatch(object Value)
        {
            // The incoming value is always the left side and this.Value the right side. Equal and
            // NotEqual come first because they are the only operators that work for every value
            // type.
            if (Operator.Value == ConditionOperator.EOperator.Equal)
            {
                return IsMatchEqualsOperator(Value);
            }

            else if (Operator.Value == ConditionOperator.EOperator.NotEqual)
            {
                return IsMatchNotEqualsOperator(Value);
            }

            // Ordering operators have no meaning for text, so a Text field with Greater,
            // GreaterOrEqual, Less or LowerOrEqual never matches.
            if (Field.ValueType == ConditionField.EValueType.Text)
            {
                return false;
            }

            else if (Operator.Value == ConditionOperator.EOperator.Greater)
            {
                return IsMatchGreaterOperator(Value);
            }

            else if (Operator.Value == ConditionOperator.EOperator.GreaterOrEqual)
            {
                return IsMatchGreaterThanEqualOperator(Value);
            }

            else if (Operator.Value == ConditionOperator.EOperator.Less)
            {
                return IsMatchLowerOperator(Value);
            }

            else if (Operator.Value == ConditionOperator.EOperator.LowerOrEqual)
            {
                return IsMatchLowerThanEqualOperator(Value);
            }

            // An operator value not handled above matches nothing.
            return false;
        }

        /// <summary>
        /// Überprüft ob die Condition gültig ist
        /// </summary>
        /// <returns></returns>
        internal bool IsValid()
        {
            // ToString calls Value.ToString() and IsMatch reads Field.ValueType, so both need
            // these members set, which is what this checks.
            if (Value == null) return false;
            if (Field == null) return false;
            if (!Field.IsValid()) return false;
            return true;
        }

        #region Private Functions

        /// <summary>
        /// Prüft ob der ValueType der mit Value übergebenen Condition mit dem übergebenen Value übereinstimmt
        /// </summary>
        /// <param name="Condition"></param>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool VerifyConditionValueType(Condition Condition, object Value)
        {
            // Value here is already the converted compare value. For text only null is rejected on
            // either side. For numbers and dates both sides must pass the Common checks, so a
            // number field given "abc" yields false for every operator.
            if (Condition.Field.ValueType == ConditionField.EValueType.Text)
            {
                return !(Condition.Value == null || Value == null);
            }
            else if (Condition.Field.ValueType == ConditionField.EValueType.Number)
            {
                return Common.IsNumeric(Condition.Value) && Common.IsNumeric(Value);
            }
            else if (Condition.Field.ValueType == ConditionField.EValueType.Date)
            {
                return Common.IsDate(Condition.Value) && Common.IsDate(Value);
            }
            else
            {
                return false;
            }
        }


        #region Match

        /// <summary>
        /// Überprüft ob Value der Bedingung Equals entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchEqualsOperator(object Value)
        {
            // The conversion must happen before the type check, because the check and the
            // comparison both work on the converted value and not on the caller's object.
            Value = GetRuleCompareValue(Value);

            if (!VerifyConditionValueType(this, Value)) return false;

            // Text
            if (Field.ValueType == ConditionField.EValueType.Text)
            {
                // string.Equals on two strings compares ordinally and case-sensitively, so "abc"
                // does not equal "ABC".
                if (!string.Equals(Value.ToString(), this.Value.ToString())) return false;
            }

            // Date
            else if (Field.ValueType == ConditionField.EValueType.Date)
            {
                // .Date drops the time of day, so two moments on the same day count as equal.
                if (!Convert.ToDateTime(Value).Date.Equals(Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else
            {
                // Both sides become doubles, so the texts "5" and "05" both give 5 and match.
                if (!Convert.ToDouble(Value).Equals(Convert.ToDouble(this.Value))) return false;
            }

            return true;
        }

        /// <summary>
        /// Überprüft ob Value der Bedingung NotEquals entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchNotEqualsOperator(object Value)
        {
            // The type check and the conversions are the same as in IsMatchEqualsOperator, with
            // each comparison result inverted.
            Value = GetRuleCompareValue(Value);

            // When either side does not fit the field's type (null, or not a date or number),
            // NotEqual also returns false. Such a value therefore matches neither Equal nor
            // NotEqual.
            if (!VerifyConditionValueType(this, Value)) return false;

            // Text
            if (Field.ValueType == ConditionField.EValueType.Text)
            {
                if (string.Equals(Value.ToString(), this.Value.ToString())) return false;
            }

            // Date
            else if (Field.ValueType == ConditionField.EValueType.Date)
            {
                if (Convert.ToDateTime(Value).Date.Equals(Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else
            {
                if (Convert.ToDouble(Value).Equals(Convert.ToDouble(this.Value))) return false;
            }

            return true;
        }

        /// <summary>
        /// Überprüft ob Value der Bedingung Größer entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchGreaterOperator(object Value)
        {
            Value = GetRuleCompareValue(Value);

            if (!VerifyConditionValueType(this, Value)) return false;

            // Date
            if (Field.ValueType == ConditionField.EValueType.Date)
            {
                // Example: with condition Value 100 on a number field, input 150 gives 150 > 100
                // and matches. Input 100 does not match here but does match GreaterOrEqual.
                if (!(Convert.ToDateTime(Value).Date > Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else if (Field.ValueType == ConditionField.EValueType.Number)
            {
                if (!(Convert.ToDouble(Value) > Convert.ToDouble(this.Value))) return false;
            }

            // Text
            else
            {
                // Text has no order here, so it is rejected just as in IsMatch.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Überprüft ob Value der Bedingung GrößerOderGleich entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchGreaterThanEqualOperator(object Value)
        {
            Value = GetRuleCompareValue(Value);

            if (!VerifyConditionValueType(this, Value)) return false;

            // Date
            if (Field.ValueType == ConditionField.EValueType.Date)
            {
                // Because only days are compared, any moment on the condition's own day matches,
                // whatever its time.
                if (!(Convert.ToDateTime(Value).Date >= Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else if (Field.ValueType == ConditionField.EValueType.Number)
            {
                if (!(Convert.ToDouble(Value) >= Convert.ToDouble(this.Value))) return false;
            }

            // Text
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Überprüft ob Value der Bedingung Kleiner entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchLowerOperator(object Value)
        {
            Value = GetRuleCompareValue(Value);

            if (!VerifyConditionValueType(this, Value)) return false;

            // Date
            if (Field.ValueType == ConditionField.EValueType.Date)
            {
                // A date on the condition's day does not match Less even if it is earlier in that
                // day, since times are dropped.
                if (!(Convert.ToDateTime(Value).Date < Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else if (Field.ValueType == ConditionField.EValueType.Number)
            {
                // Example: with condition Value 100, input 99.5 matches and input 100 does not.
                if (!(Convert.ToDouble(Value) < Convert.ToDouble(this.Value))) return false;
            }

            // Text
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Überprüft ob Value der Bedingung KleinerOderGleich entspricht
        /// </summary>
        /// <param name="Value"></param>
        /// <returns></returns>
        private bool IsMatchLowerThanEqualOperator(object Value)
        {
            Value = GetRuleCompareValue(Value);

            if (!VerifyConditionValueType(this, Value)) return false;

            // Date
            if (Field.ValueType == ConditionField.EValueType.Date)
            {
                if (!(Convert.ToDateTime(Value).Date <= Convert.ToDateTime(this.Value).Date)) return false;
            }

            // Number
            else if (Field.ValueType == ConditionField.EValueType.Number)
            {
                // Example: with condition Value 100, inputs 100 and 99.5 both match and 100.5 does
                // not.
                if (!(Convert.ToDouble(Value) <= Convert.ToDouble(this.Value))) return false;
            }

            // Text
            else
            {
                return false;
            }

            return true;
        }

        #endregion

        /// <summary>
        /// Turns the input into the form all comparisons use. Null stays null. An object whose type
        /// has a public method named GetRuleCompareValue supplies its value through that method,
        /// which is called with no arguments. Anything else becomes its ToString() text, so numbers
        /// and dates without that method arrive as strings and Convert parses them again, using the
        /// current culture for strings.
        /// </summary>
        private object GetRuleCompareValue(object o)
        {
            if (o == null) return null;
            if (o.GetType().GetMethod("GetRuleCompareValue") != null)
            {
                return o.GetType().GetMethod("GetRuleCompareValue").Invoke(o, null);
            }
            else
            {
                return o.ToString();
            }
        }

        #endregion

        #endregion

        #region Overrided Functions

        /// <summary>
        /// Ausgabe der Condition
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Text values are wrapped in single quotes and other values are printed as they are. A
            // text condition with Value abc prints the field, the operator, then 'abc'. Value must
            // not be null here.
            return string.Format("{0} {1} {2}", Field, Operator.ToString(), Field.ValueType == ConditionField.EValueType.Text ? "'" + Value.ToString() + "'" : Value.ToString());
        }

        #endregion
    }
}
