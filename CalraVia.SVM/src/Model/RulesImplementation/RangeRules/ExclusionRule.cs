/*
 * Binds the fixed-bound checks of ExclusionInclusionRuleBase to the Exclusion rule type.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ExclusionRule : ExclusionInclusionRuleBase
    {
        internal ExclusionRule(XmlNode n)
            : base(n, RuleType.Exclusion)
        {
        }
    }
}
