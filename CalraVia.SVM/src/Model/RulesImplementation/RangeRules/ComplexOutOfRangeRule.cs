/*
 * Binds ComplexRangeRule, whose bounds include addendum leaves, to the ComplexOutOfRange rule
 * type.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ComplexOutOfRangeRule : ComplexRangeRule
    {
        internal ComplexOutOfRangeRule(XmlNode n)
            : base(n, RuleType.ComplexOutOfRange)
        {
        }
    }
}
