using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    /// <summary>
    /// Rappresenta un presupposto DependencyBaseRule con la differenza che la regola fallisce se un item risulta nella slaveLeaf e non esiste la masterLeaf
    /// E' usata nella regola inverseDependency 
    /// </summary>
    internal class InverseDependencyRule : DependencyBaseRule
    {
        internal InverseDependencyRule(XmlNode node)
            : base(node, RuleType.InverseDependency)
        {

        }

        /// <summary>
        /// The rule passes if the master exists or the slave is missing; it fails on a slave
        /// without a master.
        /// </summary>
        protected override bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            if (ExistLeaf(doc, masterLeaf)) return true;
            if (!ExistLeaf(doc, slaveLeaf)) return true;

            return false;
        }
    }
}
