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

    /// <summary>
    /// Base of every validation rule: reads the common severity, messageKey and wrongLeaf settings
    /// from the rule node and offers helpers shared by the subclasses.
    /// </summary>
    internal abstract class Rule
    {

        /// <summary>
        /// When set, every reported violation points at this leaf instead of the leaf the rule
        /// itself checked.
        /// </summary>
        internal NodesIdentifier WrongLeaf = null;

        private string _messageKey;
        
        private Severity _severity;
        
        private RuleType _type;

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
            // key when messageKey is absent.
            this._type = ruleType;
            Init(node);
        }

        /// <summary>
        /// Inizializzazione mandatory di tutte le regole
        /// </summary>
        /// <param name="node"></param>
        private void Init(XmlNode node)
        {
            // Severity is mandatory and may only be warning, blocking or error, in any case;
            // anything else stops the rule from loading.
            string attrib = "severity";
            
            if (  node.Attributes[attrib] == null )
            {
                throw new BTException(string.Format(Localize.GetString("err.RuleNodeAttributeMandatory"), attrib));
            }

            string severityValue = node.Attributes[attrib].Value;
            switch (severityValue.ToLower())
            {
                case "warning": _severity = Severity.Warning; break;
                case "blocking": _severity = Severity.Blocking; break;
                case "error": _severity = Severity.Error; break;
                default: throw new BTException(string.Format(Localize.GetString("err.SeverityNotValid"), severityValue));
            }

            attrib = "messageKey";
            if (node.Attributes[attrib] != null)
                _messageKey = node.Attributes[attrib].Value;
            else
                _messageKey = GetMessageKeyFromType(_type);

           // The optional wrongLeaf child overrides where errors are reported, see the WrongLeaf
           // region below.
           XmlNode wrongLeafNode = node.SelectSingleNode("wrongLeaf");
           if (wrongLeafNode != null)
           {
               WrongLeaf = RuleParser.ParseNodeIdentifier(wrongLeafNode);
           }
        }

        protected Severity GetSeverity()
        {
            return _severity;
        }

        protected string GetErrorMessage(params string[] args)
        {
            // The arguments fill the placeholders of the message, so their order must match the
            // message text for this rule type.
            return string.Format(Localize.GetString(_messageKey), args);
        }

        /// <summary>
        /// A malformed XPath is reported as the leaf not existing, not as an exception.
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
        /// Only the types listed here have a default key; a rule of any other type must give
        /// messageKey in the XML or construction fails.
        /// </summary>
        private static string GetMessageKeyFromType(RuleType type)
        {
            switch (type)
            {
                case RuleType.ComplexInRange: return "SVM.Messages.ComplexInRange";
                case RuleType.ComplexOutOfRange: return "SVM.Messages.ComplexOutOfRange";
                case RuleType.Conflict: return "SVM.Messages.Conflict";
                case RuleType.Dependency: return "SVM.Messages.Dependency";
                case RuleType.Equality: return "SVM.Messages.Equality";
                case RuleType.Exclusion: return "SVM.Messages.Exclusion";
                case RuleType.ExistOnValue: return "SVM.Messages.ExistOnValue";
                case RuleType.Inclusion: return "SVM.Messages.Inclusion";
                case RuleType.Inequality: return "SVM.Messages.Inequality";
                case RuleType.InRange: return "SVM.Messages.InRange";
                case RuleType.InverseConflict: return "SVM.Messages.InverseConflict";
                case RuleType.InverseDependency: return "SVM.Messages.InverseDependency";
                case RuleType.MaximumWithValue: return "SVM.Messages.MaximumWithValue";
                case RuleType.Minimum: return "SVM.Messages.Minimum";
                case RuleType.MinimumWithValue: return "SVM.Messages.MinimumWithValue";
                case RuleType.NetMask: return "SVM.Messages.Netmask";
                case RuleType.NotExistOnValue: return "SVM.Messages.NotExistOnValue";
                case RuleType.OutOfRange: return "SVM.Messages.OutOfRange";
                case RuleType.ValueConflict: return "SVM.Messages.ValueConflict";
                case RuleType.ValueDependency: return "SVM.Messages.ValueDependency";
                case RuleType.DynamicValueConflict: return "SVM.Messages.DynamicValueConflict";
                case RuleType.DynamicValueDependency: return "SVM.Messages.DynamicValueDependency";
                case RuleType.DynamicMaximumWithValue: return "SVM.Messages.DynamicMaximumWithValue";
                case RuleType.DynamicMinimumWithValue: return "SVM.Messages.DynamicMinimumWithValue";
                // The address variant shares its default message with the plain dynamic
                // dependency.
                case RuleType.DynamicValueDependencyForAddresses: return "SVM.Messages.DynamicValueDependency";
                case RuleType.SubnetMaskCheck: return "SVM.Messages.SubnetNetmask";
                case RuleType.AddressesOverlap: return "SVM.Messages.AddressesOverlap";
                default: throw new Exception();
            }
        }

        /// <summary>
        /// Leaves without an entry are shown by their raw name; the first string in the entry is
        /// the description.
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
        /// Finds the bound for infoId; when no bound matches that id, a single bound without a
        /// match is used for every id, e.g. one value "10" applies to every item.
        /// </summary>
        protected ulong GetBound(string infoId, List<DynamicValidationInfos> boundValues)
        {
           ulong bound;
            List <DynamicValidationInfos> bv = DynamicValidationInfos.GetValidationInfoById(infoId,boundValues);
            if (bv.Count == 0)
            {
                // Several bounds and none matching the id is ambiguous, so it is an error.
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
                // More than one bound for the same id is also ambiguous.
                if (bv.Count > 1)
                {
                    throw new BTException(Localize.GetString("err.UnableRetrieveBounds"));
                }
                // Bounds must parse as ulong, so negative or fractional values are rejected.
                if (!ulong.TryParse(bv[0].Value, out bound))
                    throw new BTException(
                        string.Format(Localize.GetString("err.IntegerValueRequired"), bv[0].Value));

                return bound;
            }
        }

        #region WrongLeaf management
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
