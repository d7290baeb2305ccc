// Stand-in for DevExpress.Data (not served here): the criteria language the code uses - a small
// parser of filter strings into an operator tree, its evaluation against an object's properties
// and its translation into a System.Data (DataView.RowFilter) expression.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DevExpress.Data.Filtering.Exceptions;

namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }
}

namespace DevExpress.Data.Filtering
{
    /// <summary>
    /// Only the comparison operators. DevExpress's BinaryOperatorType also has arithmetic and
    /// bitwise members (Plus, Minus, Multiply, BitwiseAnd and others), which this stub can neither
    /// parse nor evaluate. BinaryOperator indexes its Symbols array by these values, so the order
    /// of the members has to stay as it is.
    /// </summary>
    public enum BinaryOperatorType { Equal, NotEqual, Greater, Less, LessOrEqual, GreaterOrEqual }
    public enum GroupOperatorType { And, Or }
    /// <summary>
    /// Only Not. DevExpress's UnaryOperatorType also has Minus, Plus, BitwiseNot and IsNull, so a
    /// criteria such as "[Name] Is Null" throws a CriteriaParserException in this stub, whereas
    /// DevExpress parses it.
    /// </summary>
    public enum UnaryOperatorType { Not }
    /// <summary>
    /// Only three functions. DevExpress's FunctionOperatorType has many more, such as Iif, IsNull,
    /// Len, Upper and Substring. The parser here throws "unknown function" for any other name.
    /// </summary>
    public enum FunctionOperatorType { StartsWith, EndsWith, Contains }

    /// <summary>
    /// The stub's CriteriaOperator does not override ToString, so an operator prints its type name.
    /// In DevExpress, ToString gives the criteria back as filter text.
    /// </summary>
    public abstract class CriteriaOperator
    {
        /// <summary>Parses a filter string such as "[ID] > 0 And [IsActive] = true"; an empty string gives null.</summary>
        public static CriteriaOperator Parse(string Criteria) { return new CriteriaParser(Criteria).ParseAll(); }

        internal abstract object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor);
        internal abstract string ToDataSetWhere();
    }

    public class OperandProperty : CriteriaOperator
    {
        public string PropertyName;
        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor) { return Descriptor.GetValue(Row, PropertyName); }
        internal override string ToDataSetWhere() { return "[" + PropertyName.Replace("\\", "\\\\").Replace("]", "\\]") + "]"; }
    }

    public class OperandValue : CriteriaOperator
    {
        public object Value;
        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor) { return Value; }
        internal override string ToDataSetWhere()
        {
            if (Value == null) return "NULL";
            if (Value is string) return "'" + ((string)Value).Replace("'", "''") + "'";
            if (Value is DateTime) return "#" + ((DateTime)Value).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
            if (Value is bool) return (bool)Value ? "true" : "false";
            return Convert.ToString(Value, CultureInfo.InvariantCulture);
        }
    }

    public class BinaryOperator : CriteriaOperator
    {
        public CriteriaOperator LeftOperand;
        public CriteriaOperator RightOperand;
        public BinaryOperatorType OperatorType;
        private static readonly string[] Symbols = { "=", "<>", ">", "<", "<=", ">=" };

        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor)
        {
            int? lCompare = Compare(LeftOperand.Evaluate(Row, Descriptor), RightOperand.Evaluate(Row, Descriptor));
            switch (OperatorType)
            {
                case BinaryOperatorType.Equal: return lCompare == 0;
                case BinaryOperatorType.NotEqual: return lCompare != 0;
                case BinaryOperatorType.Greater: return lCompare > 0;
                case BinaryOperatorType.Less: return lCompare < 0;
                case BinaryOperatorType.LessOrEqual: return lCompare <= 0;
                default: return lCompare >= 0;
            }
        }
        internal override string ToDataSetWhere() { return "(" + LeftOperand.ToDataSetWhere() + " " + Symbols[(int)OperatorType] + " " + RightOperand.ToDataSetWhere() + ")"; }

        /// <summary>Numbers compare by value, anything against text by its text, else like types; null when not comparable.</summary>
        internal static int? Compare(object Left, object Right)
        {
            if (Left == null || Right == null) return (Left == Right) ? 0 : (int?)null;
            if (IsNumber(Left) && IsNumber(Right))
                return Convert.ToDouble(Left, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(Right, CultureInfo.InvariantCulture));
            if (Left is string || Right is string)
                return string.CompareOrdinal(Convert.ToString(Left, CultureInfo.InvariantCulture), Convert.ToString(Right, CultureInfo.InvariantCulture));
            if (Left.GetType() == Right.GetType() && Left is IComparable) return ((IComparable)Left).CompareTo(Right);
            return Left.Equals(Right) ? 0 : (int?)null;
        }
        private static bool IsNumber(object Value)
        {
            TypeCode lCode = Type.GetTypeCode(Value.GetType());
            return lCode >= TypeCode.SByte && lCode <= TypeCode.Decimal;
        }
    }

    public class GroupOperator : CriteriaOperator
    {
        public GroupOperatorType OperatorType;
        public List<CriteriaOperator> Operands = new List<CriteriaOperator>();

        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor)
        {
            if (OperatorType == GroupOperatorType.And) return Operands.All(lOperand => true.Equals(lOperand.Evaluate(Row, Descriptor)));
            return Operands.Any(lOperand => true.Equals(lOperand.Evaluate(Row, Descriptor)));
        }
        internal override string ToDataSetWhere() { return "(" + string.Join(OperatorType == GroupOperatorType.And ? " AND " : " OR ", Operands.Select(lOperand => lOperand.ToDataSetWhere())) + ")"; }
    }

    public class UnaryOperator : CriteriaOperator
    {
        public UnaryOperatorType OperatorType;
        public CriteriaOperator Operand;
        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor) { return !true.Equals(Operand.Evaluate(Row, Descriptor)); }
        internal override string ToDataSetWhere() { return "(NOT " + Operand.ToDataSetWhere() + ")"; }
    }

    public class InOperator : CriteriaOperator
    {
        public CriteriaOperator LeftOperand;
        public List<CriteriaOperator> Operands = new List<CriteriaOperator>();
        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor)
        {
            object lValue = LeftOperand.Evaluate(Row, Descriptor);
            return Operands.Any(lOperand => BinaryOperator.Compare(lValue, lOperand.Evaluate(Row, Descriptor)) == 0);
        }
        internal override string ToDataSetWhere() { return "(" + LeftOperand.ToDataSetWhere() + " IN (" + string.Join(", ", Operands.Select(lOperand => lOperand.ToDataSetWhere())) + "))"; }
    }

    public class FunctionOperator : CriteriaOperator
    {
        public FunctionOperatorType OperatorType;
        public List<CriteriaOperator> Operands = new List<CriteriaOperator>();
        internal override object Evaluate(object Row, CriteriaCompilerDescriptor Descriptor)
        {
            string lText = Convert.ToString(Operands[0].Evaluate(Row, Descriptor), CultureInfo.InvariantCulture);
            string lPart = Convert.ToString(Operands[1].Evaluate(Row, Descriptor), CultureInfo.InvariantCulture);
            if (OperatorType == FunctionOperatorType.StartsWith) return lText.StartsWith(lPart, StringComparison.Ordinal);
            if (OperatorType == FunctionOperatorType.EndsWith) return lText.EndsWith(lPart, StringComparison.Ordinal);
            return lText.Contains(lPart);
        }
        internal override string ToDataSetWhere()
        {
            // LIKE wildcards in the searched text are bracketed so they match literally.
            string lPart = Convert.ToString(((OperandValue)Operands[1]).Value, CultureInfo.InvariantCulture);
            lPart = string.Concat(lPart.Select(c => "*%[]".IndexOf(c) >= 0 ? "[" + c + "]" : c.ToString())).Replace("'", "''");
            string lPattern = (OperatorType == FunctionOperatorType.StartsWith) ? lPart + "*" : (OperatorType == FunctionOperatorType.EndsWith) ? "*" + lPart : "*" + lPart + "*";
            return "(" + Operands[0].ToDataSetWhere() + " LIKE '" + lPattern + "')";
        }
    }

    /// <summary>Reads (dotted) property paths of the described type.</summary>
    public class CriteriaCompilerDescriptor
    {
        private CriteriaCompilerDescriptor(Type Type) { this.Type = Type; }
        private Type Type { get; }

        public static CriteriaCompilerDescriptor Get<T>() { return new CriteriaCompilerDescriptor(typeof(T)); }

        internal object GetValue(object Row, string Path)
        {
            Type lType = (Row is null || Type.IsInstanceOfType(Row)) ? Type : Row.GetType();
            foreach (string lName in Path.Split('.'))
            {
                System.Reflection.PropertyInfo lProperty = (Row == null) ? null : lType.GetProperty(lName);
                if (lProperty == null) return null;
                Row = lProperty.GetValue(Row, null);
                lType = Row?.GetType();
            }
            return Row;
        }
    }

    public static class CriteriaCompiler
    {
        /// <summary>Gives a function that evaluates the criteria against one object.</summary>
        public static Func<object, object> ToUntypedDelegate(CriteriaOperator Criteria, CriteriaCompilerDescriptor Descriptor)
        {
            if (Criteria == null) return null;
            return lRow => Criteria.Evaluate(lRow, Descriptor);
        }
    }

    public static class CriteriaToWhereClauseHelper
    {
        /// <summary>Gives the criteria as a DataView.RowFilter / DataTable.Select expression.</summary>
        public static string GetDataSetWhere(CriteriaOperator Criteria) { return (Criteria == null) ? string.Empty : Criteria.ToDataSetWhere(); }
    }

    /// <summary>
    /// Recursive descent: Or := And {Or And}; And := Not {And Not}; Not := Not Not | Comparison;
    /// Comparison := Operand [op Operand | In (Operand, ...)]; Operand := [Property] | literal | Function(...) | (Or).
    /// </summary>
    internal class CriteriaParser
    {
        private readonly string Text;
        private int Position;

        public CriteriaParser(string Text) { this.Text = Text ?? string.Empty; }

        public CriteriaOperator ParseAll()
        {
            if (string.IsNullOrWhiteSpace(Text)) return null;
            try
            {
                CriteriaOperator lResult = ParseGroup(GroupOperatorType.Or);
                SkipSpaces();
                if (Position < Text.Length) throw Error("unexpected '" + Text.Substring(Position) + "'");
                return lResult;
            }
            catch (Exception e) when (e is FormatException || e is OverflowException) { throw Error(e.Message); }
        }

        private CriteriaOperator ParseGroup(GroupOperatorType Type)
        {
            var lOperands = new List<CriteriaOperator>();
            do
            {
                CriteriaOperator lOperand = (Type == GroupOperatorType.Or) ? ParseGroup(GroupOperatorType.And) : ParseNot();
                GroupOperator lGroup = lOperand as GroupOperator;
                if (lGroup != null && lGroup.OperatorType == Type) lOperands.AddRange(lGroup.Operands);
                else lOperands.Add(lOperand);
            } while ((Type == GroupOperatorType.Or) ? (AcceptWord("Or") || Accept("||")) : (AcceptWord("And") || Accept("&&")));
            return (lOperands.Count == 1) ? lOperands[0] : new GroupOperator { OperatorType = Type, Operands = lOperands };
        }

        private CriteriaOperator ParseNot()
        {
            if (AcceptWord("Not") || (Peek("!") && !Peek("!=") && Accept("!")))
                return new UnaryOperator { OperatorType = UnaryOperatorType.Not, Operand = ParseNot() };
            return ParseComparison();
        }

        private CriteriaOperator ParseComparison()
        {
            CriteriaOperator lLeft = ParseOperand();
            if (AcceptWord("In"))
            {
                var lIn = new InOperator { LeftOperand = lLeft };
                Expect("(");
                do { lIn.Operands.Add(ParseOperand()); } while (Accept(","));
                Expect(")");
                return lIn;
            }
            string[] lSymbols = { "<=", ">=", "<>", "!=", "==", "=", "<", ">" };
            BinaryOperatorType[] lTypes = { BinaryOperatorType.LessOrEqual, BinaryOperatorType.GreaterOrEqual, BinaryOperatorType.NotEqual, BinaryOperatorType.NotEqual,
                                            BinaryOperatorType.Equal, BinaryOperatorType.Equal, BinaryOperatorType.Less, BinaryOperatorType.Greater };
            for (int i = 0; i < lSymbols.Length; i++)
            {
                if (Accept(lSymbols[i])) return new BinaryOperator { LeftOperand = lLeft, OperatorType = lTypes[i], RightOperand = ParseOperand() };
            }
            return lLeft;
        }

        private CriteriaOperator ParseOperand()
        {
            SkipSpaces();
            if (Position >= Text.Length) throw Error("unexpected end");
            char c = Text[Position];
            if (Accept("("))
            {
                CriteriaOperator lInner = ParseGroup(GroupOperatorType.Or);
                Expect(")");
                return lInner;
            }
            if (c == '[') return new OperandProperty { PropertyName = ReadUntil(']') };
            if (c == '#') return new OperandValue { Value = DateTime.Parse(ReadUntil('#'), CultureInfo.InvariantCulture) };
            if (c == '\'')
            {
                string lValue = ReadUntil('\'');
                while (Position < Text.Length && Text[Position] == '\'') lValue += "'" + ReadUntil('\'');
                return new OperandValue { Value = lValue };
            }
            if (char.IsDigit(c) || c == '.' || (c == '-' && Position + 1 < Text.Length && (char.IsDigit(Text[Position + 1]) || Text[Position + 1] == '.')))
                return new OperandValue { Value = ReadNumber() };

            int lStart = Position;
            while (Position < Text.Length && (char.IsLetterOrDigit(Text[Position]) || Text[Position] == '_' || Text[Position] == '.')) Position++;
            string lWord = Text.Substring(lStart, Position - lStart);
            if (lWord.Length == 0) throw Error("unexpected '" + c + "'");
            if (string.Equals(lWord, "True", StringComparison.OrdinalIgnoreCase)) return new OperandValue { Value = true };
            if (string.Equals(lWord, "False", StringComparison.OrdinalIgnoreCase)) return new OperandValue { Value = false };
            if (string.Equals(lWord, "Null", StringComparison.OrdinalIgnoreCase)) return new OperandValue();
            if (Accept("("))
            {
                FunctionOperatorType lType;
                if (!Enum.TryParse(lWord, true, out lType)) throw Error("unknown function " + lWord);
                var lFunction = new FunctionOperator { OperatorType = lType };
                do { lFunction.Operands.Add(ParseOperand()); } while (Accept(","));
                Expect(")");
                if (lFunction.Operands.Count != 2) throw Error(lWord + " takes two arguments");
                return lFunction;
            }
            return new OperandProperty { PropertyName = lWord };
        }

        private object ReadNumber()
        {
            int lStart = Position++;
            while (Position < Text.Length && (char.IsDigit(Text[Position]) || Text[Position] == '.')) Position++;
            string lNumber = Text.Substring(lStart, Position - lStart);
            char lSuffix = (Position < Text.Length) ? char.ToLowerInvariant(Text[Position]) : ' ';
            if (lSuffix == 'm') { Position++; return decimal.Parse(lNumber, CultureInfo.InvariantCulture); }
            if (lSuffix == 'f') { Position++; return float.Parse(lNumber, CultureInfo.InvariantCulture); }
            if (lSuffix == 'l') { Position++; return long.Parse(lNumber, CultureInfo.InvariantCulture); }
            if (lNumber.Contains(".")) return double.Parse(lNumber, CultureInfo.InvariantCulture);
            long lValue = long.Parse(lNumber, CultureInfo.InvariantCulture);
            return (lValue >= int.MinValue && lValue <= int.MaxValue) ? (object)(int)lValue : lValue;
        }

        /// <summary>Reads from the opening character to the closing one and returns the text between.</summary>
        private string ReadUntil(char Close)
        {
            int lEnd = Text.IndexOf(Close, Position + 1);
            if (lEnd < 0) throw Error("missing " + Close);
            string lValue = Text.Substring(Position + 1, lEnd - Position - 1);
            Position = lEnd + 1;
            return lValue;
        }

        private void SkipSpaces() { while (Position < Text.Length && char.IsWhiteSpace(Text[Position])) Position++; }
        private bool Peek(string Symbol) { SkipSpaces(); return string.CompareOrdinal(Text, Position, Symbol, 0, Symbol.Length) == 0; }
        private bool Accept(string Symbol)
        {
            if (!Peek(Symbol)) return false;
            Position += Symbol.Length;
            return true;
        }
        private bool AcceptWord(string Word)
        {
            SkipSpaces();
            int lEnd = Position + Word.Length;
            if (lEnd > Text.Length || string.Compare(Text, Position, Word, 0, Word.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
            if (lEnd < Text.Length && (char.IsLetterOrDigit(Text[lEnd]) || Text[lEnd] == '_')) return false;
            Position = lEnd;
            return true;
        }
        private void Expect(string Symbol) { if (!Accept(Symbol)) throw Error("expected '" + Symbol + "'"); }
        private CriteriaParserException Error(string Reason) { return new CriteriaParserException("Criteria '" + Text + "': " + Reason + " at " + Position + "."); }
    }
}

namespace DevExpress.Data.Filtering.Exceptions
{
    /// <summary>
    /// The stub's exception carries only the message text. DevExpress's CriteriaParserException
    /// also reports the Line and Column where parsing failed.
    /// </summary>
    public class CriteriaParserException : System.Exception
    {
        public CriteriaParserException(string Message) : base(Message) { }
    }
}
