/*
 * Counts the nodes matched by a leaf's XPath across the whole document and compares that number
 * with the rule's limit through the overridable Check. On failure one ValidityItem is added for
 * the leaf. Its message arguments come from GetErrorMessageParams, which subclasses can change.
 * MaximumRule accepts any node count up to the limit.
 */
using System.Xml;
using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class StaticNumerousityRuleBase : NumerousityRuleBase
    {
        internal StaticNumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
        }

        protected virtual bool Check(int count, XmlNodeList nl)
        {
            throw new System.NotImplementedException();
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();

            // With DataSource "ds", Leaf "x" and no tab page, this selects "ds/item/x".
            XmlNodeList nl = doc.SelectNodes(_leaf.GetLeafXPath());
            if (!Check(_count, nl))
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = GetSeverity();
                string[] args = GetErrorMessageParams(htLeafDescription, nl);
                vi.ItemValidityDescription = GetErrorMessage(args);
                vi.Leaf = GetWrongLeaf(_leaf);
                projVal.Add(vi);
            }

            return projVal;
        }

        protected virtual string[] GetErrorMessageParams(Hashtable htLeafDescription, XmlNodeList nl)
        {
            // Arguments are the leaf description, the limit and the actual node count.
            return new string[]{ GetLeafDescription(htLeafDescription,_leaf.GetWrongLeaf()),this._count.ToString(),nl.Count.ToString()};
        }
    }

    internal class MaximumRule : StaticNumerousityRuleBase
    {
        internal MaximumRule(XmlNode n)
            : base(n, RuleType.Maximum)
        {
        }

        protected override bool Check(int count, XmlNodeList nl)
        {
            // Limit 3 with 4 matching nodes fails; 0 nodes pass for any non-negative limit.
            return (nl.Count <= count) ? true : false;
        }
    }
}
