/*
 * Binds ComplexRangeRule, whose bounds include addendum leaves, to the ComplexInRange rule type.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ComplexInRangeRule : ComplexRangeRule
    {
        internal ComplexInRangeRule(XmlNode n)
            : base(n, RuleType.ComplexInRange)
        {

        }
    }
}
