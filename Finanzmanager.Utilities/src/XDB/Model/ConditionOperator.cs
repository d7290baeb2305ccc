/*
 * Holds one comparison operator for a condition, compares instances by that operator, and renders
 * it as a spaced symbol such as " <> " for rule text.
 */
using System;

namespace Finanzmanager.Utilities.XDB.Model
{
    class ConditionOperator
    {
        public enum EOperator
        {
            Equal,
            NotEqual,
            Greater,
            Less,
            LowerOrEqual,
            /// <summary>
            /// LessOrEqual shares LowerOrEqual's value, so either name selects the same operator.
            /// </summary>
            LessOrEqual = LowerOrEqual,
            GreaterOrEqual,
        }
        private EOperator _Value;
        public EOperator Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }
        public override bool Equals(object obj)
        {
            if (!(obj is ConditionOperator) || obj == null)
            {
                return false;
            }
            return ((ConditionOperator)obj).Value == this.Value;
        }
        public override int GetHashCode()
        {
            // Sums the character codes of the operator's name, each multiplied by 2009, so "Less"
            // gives (76+101+115+115)*2009 = 817663; equal operators have equal names and therefore
            // equal hashes.
            int result = 0;
            string data = this.Value.ToString();
            for (int i = 0; i < data.Length; i++)
            {
                char c = data[i];
                result = result + (int)c * 2009;
            }
            return result;
        }
        public override string ToString()
        {
            if (this.Value.Equals(EOperator.Equal))
            {
                return " = ";
            }
            else if (this.Value == EOperator.NotEqual)
            {
                return " <> ";
            }
            else if (this.Value == EOperator.Greater)
            {
                return " > ";
            }
            else if (this.Value == EOperator.GreaterOrEqual)
            {
                return " >= ";
            }
            else if (this.Value == EOperator.Less)
            {
                return " < ";
            }
            else if (this.Value == EOperator.LowerOrEqual)
            {
                return " <= ";
            }

            // Only a value outside the listed operators falls through to a single space.
            return " ";
        }
    }
}
