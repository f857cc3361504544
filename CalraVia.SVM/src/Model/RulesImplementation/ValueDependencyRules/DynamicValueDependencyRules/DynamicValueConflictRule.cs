/*
 * A dynamic value rule for conflicts that passes DynamicValueConflict as both its RuleType and its
 * DynamicValueRuleType, and adds no behaviour of its own.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    internal class DynamicValueConflictRule : DynamicValueRule
    {
        internal DynamicValueConflictRule(System.Xml.XmlNode n)
            : base(n, RuleType.DynamicValueConflict, DynamicValueRuleType.DynamicValueConflict)
        {
        }
    }
}
