/*
 * Exception raised when a parsed query contains a criteria operator type that the rule conversion
 * cannot represent, with an optional inner cause.
 */
using System;

namespace Finanzmanager.Utilities.XDB.Exceptions
{
    public class NotSupportedCriteriaOperator : System.Exception
    {
        public NotSupportedCriteriaOperator(string Message) : base(Message)
        {
            
        }

        public NotSupportedCriteriaOperator(string Message, System.Exception InnerException) : base(Message, InnerException)
        {

        }
    }
}
