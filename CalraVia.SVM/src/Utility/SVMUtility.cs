/*
 * XML names and default message keys shared by the rule classes, plus the routine that reads leaf
 * values out of a document. RetrieveValues evaluates a NodesIdentifier's item XPath, takes each
 * item's own text or the text of a sub-leaf beneath it, keeps it if an optional string-presence
 * filter and the identifier's substring step both accept it, and pairs the result with the item's
 * additional info. Rules read each leaf this way and then match entries of different lists by Id.
 * FilterDynamicValidationInfos applies the same presence test to a list already read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Rappresenta le costanti di uso comune
    /// </summary>
    internal class SVMConstants
    {
        /// <summary>
        /// RuleParser joins these into the XPath rules/rule to find rule elements.
        /// </summary>
        internal const string SVM_XML_ROOT = "rules";
        internal const string SVM_XML_RULE = "rule";

        /// <summary>
        /// Used both as a child element name, selected by rules such as NetmaskRule, and as the
        /// default attribute name read by ParseNodeIdentifier.
        /// </summary>
        internal const string SVM_XML_LEAF = "leaf";
        internal const string SVM_XML_VALUE = "value";
        /// <summary>
        /// Child elements whose inner text holds the fixed unsigned bounds of inclusion and
        /// exclusion rules.
        /// </summary>
        internal const string SVM_XML_LOWERBOUND = "lower";
        internal const string SVM_XML_UPPERBOUND = "upper";
        internal const string SVM_XML_COUNT = "count";
        internal const string SVM_XML_MASTERLEAF = "masterLeaf";
        internal const string SVM_XML_SLAVELEAF = "slaveLeaf";
        /// <summary>
        /// Names of child elements describing per-item bound leaves for range rules; the addendum
        /// pair is read by ComplexRangeRule.
        /// </summary>
        internal const string SVM_XML_LOWERBOUNDLEAF = "masterLeafLowerBound";
        internal const string SVM_XML_UPPERBOUNDLEAF = "masterLeafUpperBound";
        internal const string SVM_XML_USEDATASOURCE = "useDataSource";
        internal const string SVM_XML_LOWERBOUNDLEAFADDENDUM = "masterLeafLowerBoundAddendum";
        internal const string SVM_XML_UPPERBOUNDLEAFADDENDUM = "masterLeafUpperBoundAddendum";
        internal const string SVM_XML_MASTERLEAFVALUE = "masterLeafValue";
        internal const string SVM_XML_SLAVELEAFVALUE = "slaveLeafValue";
        /// <summary>
        /// Attribute whose presence makes ParseNodeIdentifier mark the leaf as a sub-node read
        /// under each item.
        /// </summary>
        internal const string SVM_XML_DATASOURCE = "dataSource";
        internal const string SVM_XML_ATTR_WRONGLEAF = "wrongLeaf";
        internal const string SVM_XML_ATTR_SEVERITY = "severity";
        internal const string SVM_XML_ATTR_MESSAGEKEY = "messageKey";
        internal const string SVM_XML_ATTR_NAME = "name";

        /// <summary>
        /// Localization keys of the SVM.Messages family, one per rule kind.
        /// </summary>
        internal const string SVM_XML_DEFAULTMESSAGES_EQUALITY = "SVM.Messages.Equality";
        internal const string SVM_XML_DEFAULTMESSAGES_INEQUALITY = "SVM.Messages.Inequality";
        internal const string SVM_XML_DEFAULTMESSAGES_INCLUSION = "SVM.Messages.Inclusion";
        internal const string SVM_XML_DEFAULTMESSAGES_EXCLUSION = "SVM.Messages.Exclusion";
        internal const string SVM_XML_DEFAULTMESSAGES_MINIMUM = "SVM.Messages.Minimum";
        internal const string SVM_XML_DEFAULTMESSAGES_MINIMUMWITHVALUE = "SVM.Messages.MinimumWithValue";
        internal const string SVM_XML_DEFAULTMESSAGES_MAXIMUMWITHVALUE = "SVM.Messages.MaximumWithValue";
        internal const string SVM_XML_DEFAULTMESSAGES_DEPENDENCY = "SVM.Messages.Dependency";
        internal const string SVM_XML_DEFAULTMESSAGES_CONFLICT = "SVM.Messages.Conflict";
        internal const string SVM_XML_DEFAULTMESSAGES_INVERSEDEPENDENCY = "SVM.Messages.InverseDependency";
        internal const string SVM_XML_DEFAULTMESSAGES_INVERSECONFLICT = "SVM.Messages.InverseConflict";
        internal const string SVM_XML_DEFAULTMESSAGES_VALUEDEPENDENCY = "SVM.Messages.ValueDependency";
        internal const string SVM_XML_DEFAULTMESSAGES_DYNAMICVALUEDEPENDENCY = "SVM.Messages.DynamicValueDependency";
        internal const string SVM_XML_DEFAULTMESSAGES_DYNAMICVALUECONFLICT = "SVM.Messages.DynamicValueConflict";
        internal const string SVM_XML_DEFAULTMESSAGES_DYNAMICMINIMUMWITHVALUE = "SVM.Messages.DynamicMinimumWithValue";
        internal const string SVM_XML_DEFAULTMESSAGES_DYNAMICMAXIMUMWITHVALUE = "SVM.Messages.DynamicMaximumWithValue";
        internal const string SVM_XML_DEFAULTMESSAGES_VALUECONFLICT = "SVM.Messages.ValueConflict";
        internal const string SVM_XML_DEFAULTMESSAGES_EXISTONVALUE = "SVM.Messages.ExistOnValue";
        internal const string SVM_XML_DEFAULTMESSAGES_NOTEXISTONVALUE = "SVM.Messages.NotExistOnValue";
        internal const string SVM_XML_DEFAULTMESSAGES_INRANGE = "SVM.Messages.InRange";
        internal const string SVM_XML_DEFAULTMESSAGES_OUTOFRANGE = "SVM.Messages.OutOfRange";
        internal const string SVM_XML_DEFAULTMESSAGES_COMPLEXINRANGE = "SVM.Messages.ComplexInRange";
        internal const string SVM_XML_DEFAULTMESSAGES_COMPLEXOUTOFRANGE = "SVM.Messages.ComplexOutOfRange";
        internal const string SVM_XML_DEFAULTMESSAGES_NETMASK = "SVM.Messages.Netmask";
        internal const string SVM_XML_DEFAULTMESSAGES_SubnetNETMASK = "SVM.Messages.SubnetNetmask";
        internal const string SVM_XML_DEFAULTMESSAGES_AddressOverlap = "SVM.Messages.AddressesOverlap";
    }

    /// <summary>
    /// Rappresenta un utility
    /// </summary>
    internal class SVMUtility
    {
        /// <summary>
        /// Enumerativo per il tipo di filtraggio da applicare ai valori letti
        /// </summary>
        internal enum DynamicValidationInfosFilterType
        {
            /// <summary>
            /// Indefinito, segnala un errore
            /// </summary>
            Undefined = -1,

            /// <summary>
            /// Non applica alcun filtro
            /// </summary>
            None = 0,

            /// <summary>
            /// Verifica la presenza di una stringa
            /// </summary>
            CheckStringPresence = 1
        }

        /// <summary>
        /// Restituisce i valori delle foglie identificate da nid
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="nid"></param>
        /// <returns></returns>
        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier nid)
        {
            // None with no parameters makes the filter accept every value, so only the substring
            // step can drop one.
            return SVMUtility.RetrieveValues(doc, nid, SVMUtility.DynamicValidationInfosFilterType.None, new object[0]);
        }

        internal static List<DynamicValidationInfos> RetrieveValues(XmlDocument doc, NodesIdentifier nid, SVMUtility.DynamicValidationInfosFilterType filterType, params object[] parameters)
        {
            List<DynamicValidationInfos> l = new List<DynamicValidationInfos>();

            // A null identifier, as ParseNodeIdentifier returns for a missing leaf attribute,
            // yields an empty list rather than an error.
            if (nid == null) return l;

            string value = null;
            string addInfo = null;

            // The item XPath is evaluated from the document node; each match is one item and gives
            // at most one entry.
            foreach (XmlNode n in doc.SelectNodes(nid.GetItemLeaf()))
            {
                XmlNode valueNode = null;

                // With a data source the value is the text of the first node matching Leaf under
                // the item; otherwise it is the item node's own text, including the text of its
                // descendants.
                if (nid.DataSource != null)
                {
                    valueNode = n.SelectSingleNode(nid.Leaf);
                }
                else
                {
                    valueNode = n;
                }
                value = valueNode.InnerText;

                // Additional info is read from the item node n, not the value node, so a sub-leaf
                // value carries its item's info.
                addInfo = nid.GetAdditionalInfo(n);

                string partialValue;

                // The filter runs first on the full text; PerformSubstringOperation then either
                // returns false to drop the value or gives the cut text, which is stored instead
                // of the full value.
                if (SVMUtility.ValueMustBeChecked(value, filterType, parameters) &&
                    NodesIdentifier.PerformSubstringOperation(value, out partialValue, nid))
                {
                    l.Add(new DynamicValidationInfos(addInfo, partialValue));
                }
            }

            return l;
        }

        internal static string GetListDescription(List<DynamicValidationInfos> values)
        {
            string s = string.Empty;
            string comma = string.Empty;
            // Joins values with ";" and no trailing separator, e.g. a, b, c gives "a;b;c"; an
            // empty list gives an empty string.
            foreach (DynamicValidationInfos dvi in values)
            {
                s += comma + dvi.Value;
                comma = ";";
            }

            return s;
        }

        internal static List<DynamicValidationInfos> FilterDynamicValidationInfos(
            List<DynamicValidationInfos> inList,
            SVMUtility.DynamicValidationInfosFilterType filterType,
            params object[] parameters)
        {
            // Only CheckStringPresence is handled: parameters must be a string followed by two
            // bools, keep-if-present and keep-if-not-present; None throws here, unlike
            // ValueMustBeChecked, where None keeps everything.
            switch (filterType)
            {
                case SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence:
                    string toCheck = (string)parameters[0];
                    bool keepIfPresent = (bool)parameters[1];
                    bool keepIfNotPresent = (bool)parameters[2];
                    return FilterDynamicValidationInfos_CheckStringPresence(inList, toCheck, keepIfPresent, keepIfNotPresent);
                default:
                    throw new CalraVia.Core.Exceptions.BTException("Filter Type not Valid");
            }
        }
        private static List<DynamicValidationInfos> FilterDynamicValidationInfos_CheckStringPresence(
            List<DynamicValidationInfos> inList,
            string toCheck,
            bool keepIfPresent,
            bool keepIfNotPresent)
        {
            List<DynamicValidationInfos> retList = new List<DynamicValidationInfos>();

            inList.ForEach(
                delegate(DynamicValidationInfos dynamicValidationInfo)
                {
                    bool check = dynamicValidationInfo.Value.Contains(toCheck);

                    // Comparing with false just tests each flag: both true keeps every entry, both
                    // false keeps none.
                    if ((check && keepIfPresent != false)
                        || (!check && keepIfNotPresent != false))
                    {
                        retList.Add(dynamicValidationInfo);
                    }
                });

            return retList;
        }

        private static bool ValueMustBeChecked(
            string value,
            SVMUtility.DynamicValidationInfosFilterType filterType,
            params object[] parameters)
        {
            // Per-value form of the same filter, applied while values are read; Undefined and any
            // other type throw.
            switch (filterType)
            {
                case SVMUtility.DynamicValidationInfosFilterType.None:
                    return true;

                case SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence:
                    string toCheck = (string)parameters[0];
                    bool keepIfPresent = (bool)parameters[1];
                    bool keepIfNotPresent = (bool)parameters[2];
                    return ValueMustBeChecked_StringPresence(value, toCheck, keepIfPresent, keepIfNotPresent);

                default:
                    throw new CalraVia.Core.Exceptions.BTException("Tipo di filtro non valido");
            }
        }

        private static bool ValueMustBeChecked_StringPresence(
            string value,
            string toCheck,
            bool keepIfPresent,
            bool keepIfNotPresent)
        {
            // Same presence test as the list filter, so both give identical results for the same
            // parameters.
            bool check = value.Contains(toCheck);

            if ((check && keepIfPresent != false)
                || (!check && keepIfNotPresent != false))
            {
                return true;
            }

            return false;
        }
    }
}
