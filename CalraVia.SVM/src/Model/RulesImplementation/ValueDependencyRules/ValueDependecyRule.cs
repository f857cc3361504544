using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    /// <summary>
    /// Rappresenta un presupposto di valueDependency, fallisce se nel masterLeaf non vi è nessuno dei valori presenti nella lista
    /// E' usata nella regola valueDependency
    /// </summary>
    internal class ValueDependecyRule : ValueDependencyRuleBase
    {
        internal ValueDependecyRule(XmlNode n) : base(n, RuleType.ValueDependency)
        {
        }

        /// <summary>
        /// The rule passes only when at least one of the listed values is present.
        /// </summary>
        protected override bool Check(bool existValue)
        {
            return existValue;
        }
    }
}
