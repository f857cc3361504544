/*
 * Binds the fixed-bound checks of ExclusionInclusionRuleBase to the Inclusion rule type.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class InclusionRule : ExclusionInclusionRuleBase
    {
        internal InclusionRule(XmlNode n)
            : base(n, RuleType.Inclusion)
        {
        }
    }
}
