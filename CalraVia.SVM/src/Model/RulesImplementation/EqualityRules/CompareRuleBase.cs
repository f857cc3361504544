/*
 * Compares every value found at one leaf of the document against a fixed value taken from the rule
 * node, with the comparison left to a subclass's Compare. Validate reads the leaf values on each
 * call. It adds one ValidityItem per value that fails, carrying that value's Id so the faulty
 * entry can be located.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    internal class CompareRuleBase : Rule
    {
        /// <summary>
        /// This is the expected value, taken as the inner text of the rule's value child and passed
        /// unchanged both to Compare and to the message.
        /// </summary>
        string _value;
        NodesIdentifier _leafValues;
        List<DynamicValidationInfos> _leafValuesList;

        internal CompareRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAF));

            _value = node.SelectSingleNode(SVMConstants.SVM_XML_VALUE).InnerText;
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();

            _leafValuesList = SVMUtility.RetrieveValues(doc, _leafValues);        // la mettiamo nel validate così se l'oggetto viene modificato e rivalidato viene riletto dall'xmldocument (che immagino cambi in questo caso)

            foreach (DynamicValidationInfos leafValue in _leafValuesList)
            {
                if (!Compare(leafValue, _value))
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    // Message arguments in order are leaf description, expected value and actual
                    // value; expected "10" and actual "12" give {desc, "10", "12"}.
                    string[] args = { GetLeafDescription(htLeafDescription, this._leafValues.GetWrongLeaf()), _value, leafValue.Value };
                    vi.ItemValidityDescription = GetErrorMessage(args);
                    vi.DataSource = GetWrongLeafDataSource(_leafValues);
                    vi.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    vi.ItemId = leafValue.Id;
                    vi.Leaf = GetWrongLeaf(_leafValues);
                    projVal.Add(vi);
                }
            }

            return projVal;
        }

        protected virtual bool Compare(DynamicValidationInfos info, string compareValue)
        {
            // Throws in this base; a subclass overrides it to return true when info.Value
            // satisfies the comparison with compareValue.
            throw new NotImplementedException();
        }
    }
}
