/*
 * Fixes the dynamic value rule to its dependency mode and adds an address variant.
 * DynamicValueDependencyRule passes DynamicValueDependency to DynamicValueRule, with either the
 * default child element names or names and a rule type chosen by a subclass.
 * DynamicValueDependencyForAddressesRule reads its source from interfacesLeaf and its target from
 * addressesLeaf, and overrides Validate to retrieve the target values through a string-presence
 * filter on '#' before comparing.
 */
namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    using System.Xml;
    using CalraVia.SVM.Parser;
    using CalraVia.SVM.Utility;
    using System.Collections.Generic;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.Core.Exceptions;
    using System.Collections;
    
    internal class DynamicValueDependencyRule : DynamicValueRule
    {
        internal DynamicValueDependencyRule(XmlNode n)
            : base(n, RuleType.DynamicValueDependency, DynamicValueRuleType.DynamicValueDependency)     
        {
        }

        /// <summary>
        /// Lets subclasses name the source and target child elements and report under their own
        /// RuleType, which also selects the default message key.
        /// </summary>
        internal DynamicValueDependencyRule(XmlNode n, string masterLeaf, string slaveLeaf, RuleType rType)
            : base(n, rType, DynamicValueRuleType.DynamicValueDependency, masterLeaf, slaveLeaf)
        {
        }
    }

    internal class DynamicValueDependencyForAddressesRule : DynamicValueDependencyRule
    {
        /// <summary>
        /// Child element names read in place of masterLeaf and slaveLeaf.
        /// </summary>
        private const string slaveLeaf = "addressesLeaf";
        private const string masterLeaf = "interfacesLeaf";

        #region DynamicValueDependencyForAddressesRule

        internal DynamicValueDependencyForAddressesRule(XmlNode n)
            : base(n, masterLeaf, slaveLeaf, RuleType.DynamicValueDependencyForAddresses)
        {
        }
        #endregion DynamicValueDependencyForAddressesRule

        #region DynamicValueDependencyForAddressesRule Methods

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity prjValidity = new ProjectValidity();

            List<DynamicValidationInfos> sValues = SVMUtility.RetrieveValues(doc, _source);
            // Unlike the base Validate, target values are retrieved with a CheckStringPresence
            // filter on '#' and the two flags shown, while source values are retrieved unfiltered.
            List<DynamicValidationInfos> tValues = SVMUtility.RetrieveValues(doc, _target, SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence, "#", true, false);
            List<DynamicValidationInfos> valid = null;

            switch (this.dynamicValueRuleType)
            {
                case DynamicValueRuleType.DynamicValueConflict:
                    valid = DynamicValidationInfos.CompareList(sValues, tValues, false);

                    break;
                case DynamicValueRuleType.DynamicValueDependency:
                    valid = DynamicValidationInfos.CompareList(sValues, tValues, true);
                    break;
            }

            // One description of all source values is built once and shared by every item's
            // message.
            string masterValue = SVMUtility.GetListDescription(sValues);
            // Prendo il wrong
            // Prendo le descrizioni;                
            foreach (DynamicValidationInfos dvi in valid)
            {
                // Ottengo il codice del leaf fuori
                string wrongLeaf = this.GetWrongLeaf(_target);

                ValidityItem validityItem = new ValidityItem();
                validityItem.Severity = GetSeverity();
                // Message placeholders: {0} is the offending target value, {1} the wrong leaf's
                // description, and {2} the source list.
                string[] argomenti = { dvi.Value, GetLeafDescription(htLeafDescription, wrongLeaf), masterValue };
                validityItem.ItemValidityDescription = GetErrorMessage(argomenti);
                validityItem.DataSource = GetWrongLeafDataSource(_target);
                validityItem.RelativeLeaf = GetWrongLeafLeaf(_target);
                validityItem.ItemId = dvi.Id;
                validityItem.Leaf = GetWrongLeaf(_target);
                prjValidity.Add(validityItem);
            }
            return prjValidity;
        }
        #endregion DynamicValueDependencyForAddressesRule Methods
    }
}
