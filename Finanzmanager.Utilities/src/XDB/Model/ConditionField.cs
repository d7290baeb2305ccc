/*
 * Names the element a condition reads and the kind of value it compares against. Two fields are
 * equal when their names match, whatever their value type, and a field is valid only with a
 * non-empty name.
 */
using System;

namespace Finanzmanager.Utilities.XDB.Model
{
    class ConditionField
    {
        public enum EValueType
        {
            String,
            /// <summary>
            /// Text is an alias with the same value as String.
            /// </summary>
            Text = String,
            Number,
            Date
        }
        public string FieldName { get; set; } = string.Empty;
        public ConditionField.EValueType ValueType { get; set; }
        public override bool Equals(object obj)
        {
            if (!(obj is ConditionField) || obj == null)
            {
                return false;
            }
            return (((ConditionField)obj).FieldName.Equals(this.FieldName));
        }
        public override string ToString()
        {
            return string.Format("[{0}] {{{1}}}", this.FieldName, this.ValueType.ToString());
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        internal bool IsValid()
        {
            if (String.IsNullOrEmpty(this.FieldName))
            {
                return false;
            }
            return true;
        }
    }
}
