/*
 * Represents a tree of conditions joined by one logical operator, with nested rules for
 * parenthesized groups, and evaluates that tree against an XML element. IsMatch first checks that
 * the tree is valid. It then folds each condition's result into one running value, looking up each
 * field as a child element, and afterwards folds in each sub-rule's result. Under AND, evaluation
 * stops calling conditions and sub-rules once the running value is false; any other operator type,
 * including NONE, combines results with OR.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;

namespace Finanzmanager.Utilities.XDB.Model
{
    internal class Rule
    {
        public Rule()
        {
            Conditions = new List<Condition>();
            SubRules = new List<Rule>();
        }
        public Rule ParentRule { get; set; }
        public List<Condition> Conditions { get; set; } = new List<Condition>();
        public List<Rule> SubRules { get; set; } = new List<Rule>();
        public bool IsValid
        {
            get
            {
                return VerifyValidState();
            }
        }
        public EOperatorType OperatorType { get; set; } = EOperatorType.NONE;

        private bool VerifyValidState()
        {
            // A rule with neither conditions nor sub-rules is invalid, so an empty group never
            // matches.
            if ((Conditions == null || Conditions.Count <= 0) && (SubRules == null || SubRules.Count <= 0))
            {
                return false;
            }

            foreach (Condition lCondition in Conditions)
            {
                if (!lCondition.IsValid())
                {
                    return false;
                }
            }

            if (SubRules == null)
            {
                return false;
            }
            // Validity is recursive: one invalid sub-rule at any depth makes the whole tree
            // invalid.
            if (SubRules.Find(lSubRule => !lSubRule.IsValid) != null)
            {
                return false;
            }

            return true;
        }
        public bool IsMatch(XElement xElement)
        {
            try
            {
                if (!IsValid)
                {
                    return false;
                }

                // Null means no result yet, so the first evaluated result is taken as is rather
                // than combined.
                bool? lReturnValue = null;

                foreach (Condition lCondition in Conditions)
                {
                    // Field names are lowercased for the lookup, so element names in the data must
                    // be lowercase to be found.
                    XElement element = xElement.Element(lCondition.Field.FieldName.ToLower());
                    if (element == null)
                    {
                        // A missing field counts as false and is combined with any earlier result,
                        // so an OR result that was already true stays true.
                        lReturnValue = OperatorType != EOperatorType.AND && lReturnValue == true;
                        continue;
                    }

                    // Under AND a false running value is final, so later conditions are not
                    // evaluated: results true, false, true give true, then false, and the third
                    // condition is skipped.
                    if (lReturnValue == null || lReturnValue == true || OperatorType != EOperatorType.AND)
                    {
                        bool tmpResult = System.Convert.ToBoolean(lCondition.IsMatch(element.Value));

                        // Combine new Result with last Result (lReturnValue)
                        if (lReturnValue == null)
                        {
                            lReturnValue = tmpResult;
                        }
                        else if (OperatorType == EOperatorType.AND)
                        {
                            lReturnValue = lReturnValue.Value && tmpResult;
                        }
                        else
                        {
                            lReturnValue = lReturnValue.Value || tmpResult;
                        }
                    }
                }

                if (SubRules.Count <= 0)
                {
                    return (lReturnValue == null) ? false : lReturnValue.Value;
                }

                // An AND rule that is already false returns before any sub-rule is evaluated.
                if(lReturnValue != null && lReturnValue == false && OperatorType == EOperatorType.AND)
                {
                    return lReturnValue.Value;
                }

                foreach (Rule lSubRule in this.SubRules)
                {
                    if (lReturnValue == null || lReturnValue == true || OperatorType != EOperatorType.AND)
                    {
                        // Sub-rules receive the same element, not a child of it, so nested groups
                        // test fields at the same level.
                        bool tmpResult = System.Convert.ToBoolean(lSubRule.IsMatch(xElement));

                        // Combine new Result with last Result (lReturnValue)
                        if (lReturnValue == null)
                        {
                            lReturnValue = tmpResult;
                        }
                        else if (OperatorType == EOperatorType.AND)
                        {
                            lReturnValue = lReturnValue.Value && tmpResult;
                        }
                        else
                        {
                            lReturnValue = lReturnValue.Value || tmpResult;
                        }
                    }
                }

                return (lReturnValue == null) ? false : lReturnValue.Value;
            }
            catch (System.Exception ex)
            {
                // Any failure, including one from a condition, is rethrown with the element's XML
                // text attached for context.
                throw new System.Exception(string.Format("An error occurred while processing [isMatch] on database element [{0}]!", xElement != null ? xElement.ToString() : "xElement is null"), ex);
            }
        }
        /// <summary>
        /// Joins the conditions' text with the operator name and prefixes each sub-rule's text with
        /// it, without adding parentheses.
        /// </summary>
        public override string ToString()
        {
            var lDebugString = new StringBuilder();
            foreach (Condition lCondition in Conditions)
            {
                lDebugString.Append(lCondition.ToString());
                if (!Conditions.Last().Equals(lCondition))
                {
                    lDebugString.Append(string.Format(" {0} ", OperatorType));
                }
            }
            foreach (Rule lSubRule in SubRules)
            {
                lDebugString.Append(string.Format(" {0} ", OperatorType));
                lDebugString.Append(lSubRule.ToString());
            }
            return lDebugString.ToString();
        }
        /// <summary>
        /// NONE is the default, and IsMatch treats it like OR.
        /// </summary>
        public enum EOperatorType
        {
            AND,
            OR, 
            NONE
        }
    }
}
