/*
 * Turns a filter query string into a Rule tree and matches XML elements against it. The
 * constructor parses the text with DevExpress CriteriaOperator.Parse and accepts only a single
 * binary comparison or a group at the top. It converts binary operators into conditions and group
 * operators into rules, recursively. Every failure is thrown from the constructor, so a
 * constructed instance always holds a rule that IsMatch can use.
 */
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Exceptions;
using Finanzmanager.Utilities.XDB.Exceptions;
using System;
using System.Linq;
using System.Xml.Linq;

namespace Finanzmanager.Utilities.XDB.Model
{
    public class Where
    {
        Rule _Rule = null;
        string _QueryString = string.Empty; 
        public Where(string Query)
        {
            _QueryString = Query;

            ParseString(Query);
        }
        public string QueryString
        {
            get
            {
                return _QueryString;
            }
        }
        internal Rule Rule
        {
            get
            {
                return _Rule;
            }
        }
        private CriteriaOperator QueryCriteriaOperator { get; set; }
        private bool ParseString(string Query)
        {
            try
            {
                // Parsing Query.
                this.QueryCriteriaOperator = CriteriaOperator.Parse(Query);

                // Check if parsed operator is valid, throws exception if not.
                IsQueryCriteriaOperatorValid(this.QueryCriteriaOperator);

                // Convert DevExpress Operator to our own Rule object system.
                if (this.QueryCriteriaOperator.GetType().Equals(typeof(BinaryOperator)))
                {
                    // A lone comparison is wrapped in an AND rule with one condition, so IsMatch
                    // needs no special case for it.
                    _Rule = new Rule
                    {
                        OperatorType = Finanzmanager.Utilities.XDB.Model.Rule.EOperatorType.AND
                    };
                    this.Rule.Conditions.Add(ConvertBinaryOperator(this.QueryCriteriaOperator, this.Rule));
                }
                else if (this.QueryCriteriaOperator.GetType().Equals(typeof(GroupOperator)))
                {
                    _Rule = ConvertGroupOperator(this.QueryCriteriaOperator);
                }
                else
                {
                    throw new NotSupportedCriteriaOperator(string.Format("The given criteria operator is not supported! Type = {0}", this.QueryCriteriaOperator.GetType().ToString()));
                }


                return true;
            }
            catch (System.Exception e)
            {
                // Only parser errors become a ParseRuleException carrying the query. Everything
                // else, including the ParseRuleException and NotSupportedCriteriaOperator raised
                // in this method, is wrapped in a plain Exception that names this method.
                if (e.GetType().Equals(typeof(CriteriaParserException)))
                {
                    throw new ParseRuleException(string.Format("Unable to parse given query!{0}{1}", Environment.NewLine, "Query: " + Query), e);
                }
                else
                {
                    throw new System.Exception(string.Format("Error in Function [{0}]", System.Reflection.MethodInfo.GetCurrentMethod().Name), e);
                }
            }
        }
        private bool IsQueryCriteriaOperatorValid(CriteriaOperator CriteriaOperator)
        {
            if (CriteriaOperator == null)
            {
                throw new ParseRuleException("Given query did not pass validation rules! [CriteriaOperator] is null!");
            }
            else if (!CriteriaOperator.GetType().Equals(typeof(BinaryOperator)) && !CriteriaOperator.GetType().Equals(typeof(GroupOperator)))
            {
                throw new ParseRuleException("Given query did not pass validation rules! [CriteriaOperator] has not the correkt type!");
            }
            return true;
        }
        /// <summary>
        /// Expects a property on the left and a literal value on the right, as in [Amount] &gt;
        /// 100; the hard casts throw for other shapes such as [A] = [B].
        /// </summary>
        private Condition ConvertBinaryOperator(object o, Rule Rule)
        {
            BinaryOperator lObj = (o as BinaryOperator);

            // The DevExpress operator type is mapped by name onto EOperator, so any type without a
            // same-named member makes Enum.Parse throw.
            return new Condition(Rule)
            {
                Operator = new ConditionOperator
                {
                    Value = (ConditionOperator.EOperator)Enum.Parse(typeof(ConditionOperator.EOperator), lObj.OperatorType.ToString())
                },
                Value = ((OperandValue)lObj.RightOperand).Value,
                Field = new ConditionField
                {
                    FieldName = ((OperandProperty)lObj.LeftOperand).PropertyName,
                    ValueType = GetCompareValueType(((OperandValue)lObj.RightOperand).Value)
                }
            };
        }
        /// <summary>
        /// The recursion mirrors the group nesting: "[A] = 1 And ([B] = 2 Or [C] = 3)" gives an AND
        /// rule with one condition and one OR sub-rule holding two conditions.
        /// </summary>
        private Rule ConvertGroupOperator(object o)
        {
            GroupOperator lObj = (o as GroupOperator);
            // The group type is matched ignoring case, so And and Or map onto AND and OR.
            Rule lRule = new Rule
            {
                OperatorType = (Rule.EOperatorType)Enum.Parse(typeof(Rule.EOperatorType), lObj.OperatorType.ToString(), true)
            };
            foreach (object oPerand in lObj.Operands)
            {                
                if (oPerand.GetType().Equals(typeof(BinaryOperator)))
                {
                    lRule.Conditions.Add(ConvertBinaryOperator(oPerand, lRule));
                }
                else if (oPerand.GetType().Equals(typeof(GroupOperator)))
                {
                    lRule.SubRules.Add(ConvertGroupOperator(oPerand));
                }
                else
                {
                    // Any operand that is neither a binary nor a group operator stops the
                    // conversion.
                    throw new NotSupportedCriteriaOperator(string.Format("Error while converting in own Rule. Type {0} is not supported!", oPerand.GetType()));
                }
            }
            return lRule;
        }
        /// <summary>
        /// Chooses the comparison type from the literal. Null is treated as text, then a numeric
        /// value without spaces as a number, then anything DateTime.TryParse accepts as a date, and
        /// the rest as text. The order matters: a value that passes both the number and the date
        /// check is typed Number.
        /// </summary>
        private ConditionField.EValueType GetCompareValueType(object Value)
        {
            if (Value == null)
            {
                return ConditionField.EValueType.String;
            }

            if (Utilities.Common.IsNumeric(Value) && !Value.ToString().Contains(" "))
            {
                return ConditionField.EValueType.Number;
            }

            DateTime lDate;
            if (DateTime.TryParse(Value.ToString(), out lDate))
            {
                return ConditionField.EValueType.Date;
            }

            return ConditionField.EValueType.String;
        }

        /// <summary>
        /// Wrapper function for Rule.IsMatch(XElement)
        /// </summary>
        public bool IsMatch(XElement xElement)
        {
            // _Rule is never null here, because the constructor either sets it or throws.
            return this.Rule.IsMatch(xElement);
        }
    }
}
