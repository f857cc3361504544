/*
 * Restricts the static count to nodes whose inner text equals a value read from the rule node, and
 * passes the number of matches to a subclass's Check(int, int). The match count is kept in a field
 * because GetErrorMessageParams runs after Check during Validate. It reports that count along with
 * the compared value.
 */
using System.Xml;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class StaticNumerousityWithValueRuleBase : StaticNumerousityRuleBase
    {
        string _compareValue;
        int _numberOfOccurrencies;

        internal StaticNumerousityWithValueRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _compareValue = node.SelectSingleNode(SVMConstants.SVM_XML_VALUE).InnerText;
        }

        protected override bool Check(int count, XmlNodeList nl)
        {
            // Reset on every call so that a second validation does not add to the previous total.
            _numberOfOccurrencies = 0;
            foreach (XmlNode n in nl)
            {
                // Exact string match, so "5" and " 5" differ.
                if (n.InnerText.Equals(_compareValue)) { _numberOfOccurrencies++; }
            }

            return Check(count, _numberOfOccurrencies);
        }
        
        protected virtual bool Check(int count, int actualCount)
        {
            throw new System.NotImplementedException();
        }

        protected override string[] GetErrorMessageParams(System.Collections.Hashtable htLeafDescription, XmlNodeList nl)
        {
            return new string[] {   GetLeafDescription(htLeafDescription,_leaf.GetWrongLeaf()),
                                    this._count.ToString(),
                                    this._numberOfOccurrencies.ToString(),
                                    this._compareValue
                                };
        }
    }
}
