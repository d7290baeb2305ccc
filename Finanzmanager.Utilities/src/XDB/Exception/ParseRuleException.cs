/*
 * Exception raised when a query string cannot be parsed or fails the operator-type validation,
 * optionally wrapping the cause.
 */
using System;

namespace Finanzmanager.Utilities.XDB.Exceptions
{
    public class ParseRuleException : System.Exception
    {
        public ParseRuleException(string Message) : base(Message)
        {

        }

        public ParseRuleException(string Message, System.Exception InnerException) : base(Message, InnerException)
        {

        }
    }


}
