/*
 * Requires a slave leaf to pass a subclass-defined Check whenever the master leaf holds a given
 * value anywhere in the document. The constructor reads the master, the slave and the trigger
 * value from the rule node. Validate scans all master values and, if at least one equals the
 * trigger exactly, calls Check once on the slave XPath, recording at most one ValidityItem.
 */
using System;
using System.Linq;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    internal class ExistOnValueBaseRule : Rule
    {
        private NodesIdentifier _slave;
        private NodesIdentifier _master;
        private string _value;

        internal ExistOnValueBaseRule(XmlNode n, RuleType rtype)
            : base(n, rtype)
        {
            _master = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(SVMConstants.SVM_XML_MASTERLEAF));
            _slave = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAF));
            _value = n.SelectSingleNode(SVMConstants.SVM_XML_MASTERLEAFVALUE).InnerText;
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();

            var list = SVMUtility.RetrieveValues(doc,_master);

            // This is plain string Equals, so case and whitespace must match: "Yes" does not
            // trigger a rule expecting "yes".
            var query = list.Where(info => 
                {
                    return info.Value.Equals(_value);
                });

            if (query.Count() > 0)
            {
                if (!Check(doc, _slave.GetLeafXPath()))    
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    // Message arguments are the slave XPath, the master XPath and the trigger
                    // value.
                    string[] args = { this._slave.GetLeafXPath(), _master.GetLeafXPath(), _value };
                    vi.ItemValidityDescription = GetErrorMessage(args);
                    vi.Leaf = GetWrongLeaf(this._slave);
                    projVal.Add(vi);
                }
            }

            return projVal;
        }

        protected virtual bool Check(XmlDocument doc, string xPath)
        {
            // The base version throws; subclasses decide from the slave XPath whether the
            // requirement is met.
            throw new NotImplementedException();
        }
    }
}
