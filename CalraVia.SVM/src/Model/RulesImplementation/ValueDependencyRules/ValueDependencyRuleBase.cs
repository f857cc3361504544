/*
 * Checks, entity by entity, how a slave leaf's value relates to a master leaf's value. Validate
 * reads all values of both leaves. For each master value equal to the configured master value, it
 * looks for a slave entry with the same Id that holds the configured slave value. Check turns that
 * finding into pass or fail, and each failure adds one ValidityItem against the slave leaf, keyed
 * by the master entry's Id. The base Check always passes, so subclasses decide whether presence or
 * absence is the error.
 */
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
    internal class ValueDependencyRuleBase : Rule
    {
        NodesIdentifier _slave;
        NodesIdentifier _master;
        /// <summary>
        /// Both expected values come from the rule node's inner text and are compared by exact
        /// string equality.
        /// </summary>
        string _slaveLeafValue;
        string _masterLeafValue;

        internal ValueDependencyRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAF));
            _master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_MASTERLEAF));

            _slaveLeafValue = node.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAFVALUE).InnerText;
            _masterLeafValue = node.SelectSingleNode(SVMConstants.SVM_XML_MASTERLEAFVALUE).InnerText;
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();
            List<DynamicValidationInfos> slaveValues = SVMUtility.RetrieveValues(doc, _slave);              //leaf slave

            List<DynamicValidationInfos> masterValues = SVMUtility.RetrieveValues(doc, _master);             //leaf master

            
            // Master entries with any other value are skipped. If none match, no item is produced
            // whatever the slave values are.
            foreach (var item in masterValues)
            {
                var value = item.Value;
                if (value.Equals(this._masterLeafValue))                              
                {
                    // Suppose the master value is "Y" and the slave value is "Y". A master entry
                    // {Id "7", Value "Y"} whose only slave entry is {Id "7", Value "N"} gives
                    // exist = false.
                    bool exist = ExistInfoWithIDAndValue(slaveValues, item.Id, _slaveLeafValue);

                    if (!Check(exist))
                    {
                        ValidityItem vi = new ValidityItem();
                        vi.Severity = GetSeverity();
                        string[] args = GetErrorMessageArgs(htLeafDescription);
                        vi.ItemValidityDescription = GetErrorMessage(args);
                        vi.Leaf = GetWrongLeaf(_slave);
                        vi.DataSource = GetWrongLeafDataSource(_slave);
                        vi.RelativeLeaf = GetWrongLeafLeaf(_slave);
                        vi.ItemId = item.Id;
                        projVal.Add(vi);
                    }
                }
            }

            return projVal;
        }

        protected string[] GetErrorMessageArgs(Hashtable htLeafDescription)
        {
            // Arguments in order are the slave description, the slave value, the master
            // description and the master value.
            return new string[]{
                                    GetLeafDescription(htLeafDescription,_slave.GetWrongLeaf()),
                                    _slaveLeafValue,
                                    GetLeafDescription(htLeafDescription,_master.GetWrongLeaf()),
                                    _masterLeafValue
                                };

        }

        /// <summary>
        /// A null id drops the Id condition, so any slave entry holding the value counts. Otherwise
        /// id.Equals(info.Id) is called on the master Id, so a slave entry with a null Id does not
        /// match.
        /// </summary>
        private bool ExistInfoWithIDAndValue(List<DynamicValidationInfos> l, string id, string value)
        {
            if (id != null)
            {
                var toTest = l.Where(info =>
                {
                    return (id.Equals(info.Id) && info.Value.Equals(value));
                });

                return toTest.Count() > 0 ? true : false;
            }
            else
            {
                var toTest = l.Where(info =>
                {
                    return info.Value.Equals(value);
                });

                return toTest.Count() > 0 ? true : false;
            }
        }

        protected virtual bool Check(bool existValue)
        {
            // The base accepts every case. Overrides return existValue or its negation to require
            // or forbid the slave value.
            return true;
        }
    }
}
