// Stand-in for the DevExpress.Data criteria library (DevExpress is not served here).
using System.Collections.Generic;

namespace DevExpress.Data.Filtering
{
    public enum BinaryOperatorType { Equal, NotEqual, Greater, Less, LessOrEqual, GreaterOrEqual }
    public enum GroupOperatorType { And, Or }

    public abstract class CriteriaOperator
    {
        public static CriteriaOperator Parse(string Criteria, params object[] Parameters)
        {
            throw new System.NotImplementedException();
        }
    }

    public class OperandProperty : CriteriaOperator
    {
        public string PropertyName;
    }

    public class OperandValue : CriteriaOperator
    {
        public object Value;
    }

    public class BinaryOperator : CriteriaOperator
    {
        public CriteriaOperator LeftOperand;
        public CriteriaOperator RightOperand;
        public BinaryOperatorType OperatorType;
    }

    public class GroupOperator : CriteriaOperator
    {
        public GroupOperatorType OperatorType;
        public List<CriteriaOperator> Operands = new List<CriteriaOperator>();
    }
}

namespace DevExpress.Data.Filtering.Exceptions
{
    public class CriteriaParserException : System.Exception
    {
        public CriteriaParserException(string Message) : base(Message) { }
    }
}
