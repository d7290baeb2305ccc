/*
 * Declares the two logical connectives AND and OR as an enum.
 */
namespace Finanzmanager.Utilities.XDB.Model
{  
    internal class LogicalOperator
    {
        public enum EOperator
        {
            AND,
            OR
        }
    }
}
