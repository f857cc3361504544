using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    /// <summary>
    /// Rappresenta una valueDependency invertita, fallisce se nel masterLeaf vi è uno dei valori presente nella lista
    /// E' usata nella regola valueConflict
    /// </summary>
    internal class ValueConflictRule : ValueDependencyRuleBase
    {
        internal ValueConflictRule(XmlNode n) : base(n, RuleType.ValueConflict)
        {
        }

        /// <summary>
        /// The rule fails when one of the listed values is found in the master leaf.
        /// </summary>
        protected override bool Check(bool existValue)
        {
            return ! existValue;
        }
    }
}
