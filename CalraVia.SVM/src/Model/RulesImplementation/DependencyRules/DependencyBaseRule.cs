/*
 * Checks a dependency between two leaves of the validated XML document. The constructor parses the
 * master and slave leaf identifiers from the rule node, and Validate hands their XPaths to Check,
 * which a subclass overrides. When Check fails, one ValidityItem is recorded against the slave
 * leaf, with a message naming both leaves.
 */
using System;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    internal class DependencyBaseRule : Rule
    {
        /// <summary>
        /// Master and slave are parsed once per rule in the constructor and reused by every
        /// Validate call. Check receives them in XPath form, while the message uses the
        /// DataSource/Leaf form.
        /// </summary>
        protected NodesIdentifier _master;
        protected NodesIdentifier _slave;

        internal DependencyBaseRule(XmlNode node, RuleType ruleType)
            : base(node, ruleType)
        {
            _master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_MASTERLEAF));
            _slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAF));
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();

            string slaveLeaf = _slave.GetWrongLeaf();
            string masterLeaf = _master.GetWrongLeaf();

            // slaveLeaf, masterLeaf: the paths of the leaves inside their items are checked
            if (!Check(doc, _slave.GetLeafXPath(), _master.GetLeafXPath()))
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = GetSeverity();
                string[] args = { slaveLeaf, masterLeaf };
                vi.ItemValidityDescription = GetErrorMessage(args);
                // The item points at the slave leaf, so the dependent leaf, not the master, is
                // reported as wrong.
                vi.Leaf = GetWrongLeaf(_slave);
                vi.DataSource = _slave.DataSource;
                vi.RelativeLeaf = _slave.Leaf;
                projVal.Add(vi);
            }

            return projVal;
        }

        protected virtual bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf)
        {
            // The base version throws, so a rule only works through a subclass that overrides
            // Check to return true when the dependency holds.
            throw new NotImplementedException();
        }
    }
}
