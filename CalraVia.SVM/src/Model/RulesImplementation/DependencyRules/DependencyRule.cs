/*
 * Dependency test for one master/slave pair: the pair fails only when the master leaf exists and
 * the slave leaf does not, so an absent master passes whatever the slave holds.
 */
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Rappresenta un presupposto DependencyBaseRule
    /// E' usata nella regola dependency
    /// </summary>
    internal class DependencyRule : DependencyBaseRule
    {
        internal DependencyRule(XmlNode node)
            : base(node, RuleType.Dependency)
        {

        }

        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (! ExistLeaf(doc, masterLeaf)) return true;
            if (ExistLeaf(doc, slaveLeaf)) return true;

            return false;
        }
    }
}
