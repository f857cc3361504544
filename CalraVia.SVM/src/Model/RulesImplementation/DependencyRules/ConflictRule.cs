using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Rappresenta un presupposto DependencyBaseRule con la differenza che la regola fallisce se esistono sia la masterLeaf che la slaveLeaf
    /// E' usata nella regola conflict
    /// </summary>
    internal class ConflictRule : DependencyBaseRule
    {
        internal ConflictRule(XmlNode node)
            : base(node, RuleType.Conflict)
        {

        }

        /// <summary>
        /// The rule passes if either leaf is missing and fails only when master and slave both
        /// exist.
        /// </summary>
        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (! ExistLeaf(doc, masterLeaf)) return true;
            if (! ExistLeaf(doc, slaveLeaf)) return true;

            return false;
        }
    }
}
