/*
 * Base for every validation rule built from XML. Its constructor records the rule type, then reads
 * the mandatory severity attribute, an optional message key that otherwise defaults from the type,
 * and an optional wrongLeaf child. Subclasses implement Validate and use the protected helpers to
 * fill ValidityItems: severity, formatted localized message, leaf descriptions, numeric bounds and
 * the location to report, where a rule-wide WrongLeaf overrides the per-identifier one.
 */
namespace CalraVia.SVM.Model.RulesImplementation
{
    using System;
    using System.Xml;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.Core.Exceptions;
    using CalraVia.SVM.Utility;
    using CalraVia.SVM.Localization;
    using CalraVia.SVM.Parser;
    using System.Collections.Generic;
    using System.Collections;

    internal abstract class Rule
    {

        /// <summary>
        /// When a wrongLeaf child is present, this identifier replaces the identifier passed to
        /// each GetWrongLeaf helper, so every item of the rule points to the same location.
        /// </summary>
        internal NodesIdentifier WrongLeaf = null;

        private string _messageKey;
        
        private Severity _severity;
        
        private RuleType _type;

        /// <summary>
        /// Sets defaults only; the XmlNode constructor chains here first, so Init overwrites them.
        /// </summary>
        internal Rule()
        {
            _severity = Severity.None;
            _type = RuleType.Unknown;
            _messageKey = string.Empty;
            WrongLeaf = null;
        }

        internal Rule(XmlNode node, RuleType ruleType)
            : this()
        {
            // The type must be set before Init, because Init uses it to pick the default message
            // key; with the default Unknown that lookup would throw.
            this._type = ruleType;
            Init(node);
        }

        /// <summary>
        /// Inizializzazione mandatory di tutte le regole
        /// </summary>
        /// <param name="node"></param>
        private void Init(XmlNode node)
        {
            string attrib = SVMConstants.SVM_XML_ATTR_SEVERITY;
            
            // Severity is required for every rule; a missing attribute stops construction with a
            // localized error that names it.
            if (  node.Attributes[attrib] == null )
            {
                throw new BTException(string.Format(Localize.GetString("err.RuleNodeAttributeMandatory"), attrib));
            }

            string severityValue = node.Attributes[attrib].Value;
            // Matched case-insensitively against warning, blocking and error, and any other value
            // throws, so Severity.None stays only for rules built with the parameterless
            // constructor.
            switch (severityValue.ToLower())
            {
                case "warning": _severity = Severity.Warning; break;
                case "blocking": _severity = Severity.Blocking; break;
                case "error": _severity = Severity.Error; break;
                default: throw new BTException(string.Format(Localize.GetString("err.SeverityNotValid"), severityValue));
            }

            attrib = SVMConstants.SVM_XML_ATTR_MESSAGEKEY;
            // An explicit messageKey attribute takes precedence over the type's default key.
            if (node.Attributes[attrib] != null)
                _messageKey = node.Attributes[attrib].Value;
            else
                _messageKey = GetMessageKeyFromType(_type);

           // The constant is used as a relative XPath, so only a direct child element with that
           // name is found.
           XmlNode wrongLeafNode = node.SelectSingleNode(SVMConstants.SVM_XML_ATTR_WRONGLEAF);
           if (wrongLeafNode != null)
           {
               WrongLeaf = RuleParser.ParseNodeIdentifier(wrongLeafNode);
           }
        }

        protected Severity GetSeverity()
        {
            return _severity;
        }

        /// <summary>
        /// The key is resolved at call time, so the current resource managers apply. The args fill
        /// placeholders {0}, {1} and so on, and subclasses may pass a prepared array directly.
        /// </summary>
        protected string GetErrorMessage(params string[] args)
        {
            return string.Format(Localize.GetString(_messageKey), args);
        }

        /// <summary>
        /// Returns false both when nothing matches and when SelectNodes throws, for example on a
        /// malformed XPath, so callers cannot tell the two apart.
        /// </summary>
        protected bool ExistLeaf(XmlDocument doc, string xpath)
        {
            try
            {
                XmlNodeList nodes = doc.SelectNodes(xpath);
                if (nodes == null || nodes.Count == 0)
                    return false;
                else
                    return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal abstract ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription);

        /// <summary>
        /// DynamicValueDependencyForAddresses shares the DynamicValueDependency default message.
        /// Any type without a case, Unknown included, throws a plain Exception, so rules of such a
        /// type need an explicit messageKey attribute.
        /// </summary>
        private static string GetMessageKeyFromType(RuleType type)
        {
            switch (type)
            {
                case RuleType.ComplexInRange: return SVMConstants.SVM_XML_DEFAULTMESSAGES_COMPLEXINRANGE;
                case RuleType.ComplexOutOfRange: return SVMConstants.SVM_XML_DEFAULTMESSAGES_COMPLEXOUTOFRANGE;
                case RuleType.Conflict: return SVMConstants.SVM_XML_DEFAULTMESSAGES_CONFLICT;
                case RuleType.Dependency: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DEPENDENCY;
                case RuleType.Equality: return SVMConstants.SVM_XML_DEFAULTMESSAGES_EQUALITY;
                case RuleType.Exclusion: return SVMConstants.SVM_XML_DEFAULTMESSAGES_EXCLUSION;
                case RuleType.ExistOnValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_EXISTONVALUE;
                case RuleType.Inclusion: return SVMConstants.SVM_XML_DEFAULTMESSAGES_INCLUSION;
                case RuleType.Inequality: return SVMConstants.SVM_XML_DEFAULTMESSAGES_INEQUALITY;
                case RuleType.InRange: return SVMConstants.SVM_XML_DEFAULTMESSAGES_INRANGE;
                case RuleType.InverseConflict: return SVMConstants.SVM_XML_DEFAULTMESSAGES_INVERSECONFLICT;
                case RuleType.InverseDependency: return SVMConstants.SVM_XML_DEFAULTMESSAGES_INVERSEDEPENDENCY;
                case RuleType.MaximumWithValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_MAXIMUMWITHVALUE;
                case RuleType.Minimum: return SVMConstants.SVM_XML_DEFAULTMESSAGES_MINIMUM;
                case RuleType.MinimumWithValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_MINIMUMWITHVALUE;
                case RuleType.NetMask: return SVMConstants.SVM_XML_DEFAULTMESSAGES_NETMASK;
                case RuleType.NotExistOnValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_NOTEXISTONVALUE;
                case RuleType.OutOfRange: return SVMConstants.SVM_XML_DEFAULTMESSAGES_OUTOFRANGE;
                case RuleType.ValueConflict: return SVMConstants.SVM_XML_DEFAULTMESSAGES_VALUECONFLICT;
                case RuleType.ValueDependency: return SVMConstants.SVM_XML_DEFAULTMESSAGES_VALUEDEPENDENCY;
                case RuleType.DynamicValueConflict: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DYNAMICVALUECONFLICT;
                case RuleType.DynamicValueDependency: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DYNAMICVALUEDEPENDENCY;
                case RuleType.DynamicMaximumWithValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DYNAMICMAXIMUMWITHVALUE;
                case RuleType.DynamicMinimumWithValue: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DYNAMICMINIMUMWITHVALUE;
                case RuleType.DynamicValueDependencyForAddresses: return SVMConstants.SVM_XML_DEFAULTMESSAGES_DYNAMICVALUEDEPENDENCY;
                case RuleType.SubnetMaskCheck: return SVMConstants.SVM_XML_DEFAULTMESSAGES_SubnetNETMASK;
                case RuleType.AddressesOverlap: return SVMConstants.SVM_XML_DEFAULTMESSAGES_AddressOverlap;
                default: throw new Exception();
            }
        }

        /// <summary>
        /// Returns the first string of the list stored under the leaf key, or the leaf name itself
        /// when the table has no such key.
        /// </summary>
        protected string GetLeafDescription(Hashtable ht, string leaf)
        {
            if (ht.ContainsKey(leaf))
            {
                List<string> ll = ht[leaf] as List<string>;
                return ll[0];
            }else
                return leaf;
        }

        /// <summary>
        /// Finds the bound whose Id equals infoId and parses it as ulong. With no Id match, a list
        /// holding exactly one entry supplies a shared bound: for [{Id x, 10}] and infoId y the
        /// result is 10. No match with zero or several entries, or several matches, throws
        /// BTException, as does a value that is negative or not an integer.
        /// </summary>
        protected ulong GetBound(string infoId, List<DynamicValidationInfos> boundValues)
        {
           ulong bound;
            List <DynamicValidationInfos> bv = DynamicValidationInfos.GetValidationInfoById(infoId,boundValues);
            if (bv.Count == 0)
            {
                if (boundValues.Count != 1)
                {
                    throw new CalraVia.Core.Exceptions.BTException("???");
                }
                if (!ulong.TryParse(boundValues[0].Value, out bound))
                        throw new BTException(
                            string.Format(Localize.GetString("err.IntegerValueRequired"), boundValues[0].Value));
                return bound;

            }
            else
            {
                if (bv.Count > 1)
                {
                    throw new BTException(Localize.GetString("err.UnableRetrieveBounds"));
                }
                if (!ulong.TryParse(bv[0].Value, out bound))
                    throw new BTException(
                        string.Format(Localize.GetString("err.IntegerValueRequired"), bv[0].Value));

                return bound;
            }
        }

        #region WrongLeaf management
        /// <summary>
        /// These three helpers report the same location consistently: all use WrongLeaf when it is
        /// set, and otherwise the identifier passed in.
        /// </summary>
        protected string GetWrongLeaf(NodesIdentifier nodeIdent)
        {
            if(this.WrongLeaf != null)
            {
                return this.WrongLeaf.GetWrongLeaf();
            }

            return nodeIdent.GetWrongLeaf();
        }

        protected string GetWrongLeafDataSource(NodesIdentifier nodeIntentifier)
        {
            if(this.WrongLeaf != null)
            {
                return this.WrongLeaf.DataSource;
            }

            return nodeIntentifier.DataSource;
        }

        protected string GetWrongLeafLeaf(NodesIdentifier nodeIntentifier)
        {
            if(this.WrongLeaf != null)
            {
                return this.WrongLeaf.Leaf;
            }
            
            return nodeIntentifier.Leaf;
        }
        #endregion
    }
}
