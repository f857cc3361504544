/*
 * Base for rules that compare values found under a source leaf with values under a target leaf.
 * The constructor reads both identifiers from named child elements, masterLeaf and slaveLeaf
 * unless a subclass supplies others, and stores whether the rule is a dependency or a conflict.
 * Validate retrieves both value lists, lets DynamicValidationInfos.CompareList pick the entries to
 * report, and turns each into a ValidityItem located at the target or at the rule-wide WrongLeaf.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    using System.Collections;
    using System.Collections.Generic;
    using System.Xml;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.SVM.Parser;
    using CalraVia.SVM.Utility;

    /// <summary>
    /// Rule for dynamic dependency and conflict rules
    /// </summary>
    internal class DynamicValueRule : Rule
    {
        private const string defaultMasterLeaf = "masterLeaf";
        private const string defaultSlaveLeaf = "slaveLeaf";

        /// <summary>
        /// Selects the CompareList mode in Validate; it is set once at construction.
        /// </summary>
        protected DynamicValueRuleType dynamicValueRuleType;

        protected NodesIdentifier _source;

        protected NodesIdentifier _target;
       
        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType, string masterLeaf, string slaveLeaf)
            : base(n, rtype)
        {
            this.dynamicValueRuleType = dynRuleType;
            // Both lookups are relative XPath, so the named elements must be direct children of
            // the rule node.
            XmlNode nl = n.SelectSingleNode(masterLeaf);
            _source = RuleParser.ParseNodeIdentifier(nl);
            nl = n.SelectSingleNode(slaveLeaf);
            _target = RuleParser.ParseNodeIdentifier(nl);
        }

        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType)
            : this(n, rtype, dynRuleType, defaultMasterLeaf, defaultSlaveLeaf)
        {
        }
    

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity
            Validate(System.Xml.XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity prjValidity = new ProjectValidity();

            List<DynamicValidationInfos> sValues = SVMUtility.RetrieveValues(doc, _source);
            List<DynamicValidationInfos> tValues = SVMUtility.RetrieveValues(doc, _target);
            List<DynamicValidationInfos> valid = null;
            
            // Dependency passes true and conflict passes false to CompareList; each entry it
            // returns becomes one reported item.
            switch (this.dynamicValueRuleType)
            {
                case DynamicValueRuleType.DynamicValueConflict:
                    valid = DynamicValidationInfos.CompareList(sValues, tValues, false);
                  
                    break;
                case DynamicValueRuleType.DynamicValueDependency:
                    valid = DynamicValidationInfos.CompareList(sValues, tValues, true);
                    break;
            }

            // Built once from all source values and repeated in every message as {2}, after the
            // offending value {0} and the target description {1}.
            string masterValue = SVMUtility.GetListDescription(sValues);
            //prendo il wrong
            // Prendo le descrizioni;                
            foreach (DynamicValidationInfos dvi in valid)
            {
                // Ottengo il codice del leaf fuori
                string wrongLeaf = this.GetWrongLeaf(_target);

                ValidityItem validityItem = new ValidityItem();
                validityItem.Severity = GetSeverity();
                string[] argomenti = { dvi.Value, GetLeafDescription(htLeafDescription, wrongLeaf), masterValue };
                validityItem.ItemValidityDescription = GetErrorMessage(argomenti);
                // The location fields come from WrongLeaf when it is set, and otherwise from the
                // target identifier.
                validityItem.DataSource = GetWrongLeafDataSource(_target);
                validityItem.RelativeLeaf = GetWrongLeafLeaf(_target);
                validityItem.ItemId = dvi.Id;
                validityItem.Leaf = GetWrongLeaf(_target);
                prjValidity.Add(validityItem);

            }

            return prjValidity;

        }

    }
}
