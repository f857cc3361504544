using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Rappresenta un presupposto DependencyBaseRule che fallisce se non esistono né la masterLeaf né la slaveLeaf
    /// E' usata nella regola inverseConflict
    /// </summary>
    internal class InverseConflictRule : DependencyBaseRule
    {
        /// <summary>
        /// The rule fails only when neither leaf exists; one of the two is enough to pass.
        /// </summary>
        internal InverseConflictRule(XmlNode node)
            : base(node, RuleType.InverseConflict)
        {

        }

        /// <summary>
        /// The master is checked first, so the slave is looked up only when the master is missing.
        /// </summary>
        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (ExistLeaf(doc, masterLeaf)) return true;
            if (ExistLeaf(doc, slaveLeaf)) return true;

            return false;
        }
    }
}
