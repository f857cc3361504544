/*
 * Counts how often each distinct value occurs at a leaf and reports the values whose count breaks
 * a limit read from the rule node. NumerousityRuleBase parses the leaf and an integer count in its
 * constructor, rejecting a non-numeric count with a BTException. DynamicNumerousityRuleBase groups
 * the leaf values into a value-to-occurrences table and keeps the entries that CheckCount rejects.
 * It then emits one ValidityItem per such value. The maximum and minimum rules differ only in
 * CheckCount, which compares the limit with each value's occurrence count.
 */
using System.Xml;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;


namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal class NumerousityRuleBase : Rule
    {
        protected NodesIdentifier _leaf;
        /// <summary>
        /// The limit comes from the count child. The static numerosity rules share it but compare
        /// it with a node count instead.
        /// </summary>
        protected int _count;

        internal NumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            _leaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_LEAF));
            
            string strValue = node.SelectSingleNode(SVMConstants.SVM_XML_COUNT).InnerText;
            if (!int.TryParse(strValue, out _count))
            {
                throw new BTException(string.Format(Localize.GetString("SVM.Messages.Numeric"), SVMConstants.SVM_XML_COUNT, strValue));
            }
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            // Subclasses replace this; the dynamic and static bases each supply their own
            // Validate.
            throw new System.NotImplementedException();
        }
    }

    internal class DynamicNumerousityRuleBase : NumerousityRuleBase
    {
        internal DynamicNumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();
            List<DynamicValidationInfos> dvi = SVMUtility.RetrieveValues(doc, this._leaf);

            // ht maps each value that breaks the limit to its number of occurrences.
            Hashtable ht = Check(dvi, _count);

            foreach (DictionaryEntry dict in ht)
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = GetSeverity();
                string strOccurrencies = dict.Key.ToString();
                // Arguments are the offending value, the leaf description, the limit and the
                // occurrence count. With limit 2 and value "A" seen 3 times under the maximum rule
                // they are {"A", desc, "2", "3"}.
                string[] args = { strOccurrencies, GetLeafDescription(htLeafDescription, this._leaf.GetWrongLeaf()), this._count.ToString(), dict.Value.ToString() };
                vi.ItemValidityDescription = GetErrorMessage(args);

                // restituzione Ids e id delle entità in errore
                DynamicValidationInfos dvValInfo = GetFirstElementWithError(dvi, strOccurrencies);
                vi.DataSource = GetWrongLeafDataSource(_leaf);
                vi.RelativeLeaf = GetWrongLeafLeaf(_leaf);
                // The table key came from one of these values, so a matching entry exists, and its
                // Id marks the first entity carrying the offending value.
                vi.ItemId = dvValInfo.Id;
                vi.Leaf = GetWrongLeaf(_leaf);
                projVal.Add(vi);
            }

            return projVal;
        }
        
        protected virtual bool CheckCount(int count, int currentCount)
        {
            throw new System.NotImplementedException();
        }

        protected Hashtable GetValuesOccurrencies(List<DynamicValidationInfos> values)
        {
            // Keys are the raw Value strings, compared by ordinary string equality. Counts are
            // stored boxed and reparsed on each repeat, so values A, B, A yield {A: 2, B: 1}.
            Hashtable htValues = new Hashtable();

            foreach (DynamicValidationInfos valItem in values)
            {
                if (htValues.ContainsKey(valItem.Value))
                {
                    int numOcc;
                    if (int.TryParse(htValues[valItem.Value].ToString(), out numOcc))
                    {
                        htValues[valItem.Value] = ++numOcc;
                    }
                    
                }
                else
                {
                    htValues.Add(valItem.Value, 1);
                }
            }

            return htValues;
        }

        protected Hashtable GetValuesWithFault(Hashtable ht, int count)
        {
            Hashtable faultyValues = new Hashtable();
            foreach (DictionaryEntry dict in ht)
            {
                int currentCount;
                if (int.TryParse(dict.Value.ToString(), out currentCount))
                {
                    if (!CheckCount(count, currentCount))
                    {
                        // The original occurrence count is kept so it can be shown in the message.
                        faultyValues.Add(dict.Key, dict.Value);
                    }
                }
                
            }

            return faultyValues;
        }

        private Hashtable Check(List<DynamicValidationInfos> values, int count)
        {
            // Counting finishes before filtering, so CheckCount sees the total for each value,
            // never a partial count.
            return GetValuesWithFault(GetValuesOccurrencies(values), count);
        }

        private List<DynamicValidationInfos> GetValidationInfosWithValue(List<DynamicValidationInfos> values, string value)
        {
            var elems = values.Where(ntt =>
            {
                return ntt.Value.Equals(value);
            });

            return elems.ToList();
        }

        /// <summary>
        /// Returns the first value-matching entry in the original list order, or null when none
        /// matches.
        /// </summary>
        private DynamicValidationInfos GetFirstElementWithError(List<DynamicValidationInfos> values, string value)
        {
            List<DynamicValidationInfos> list = GetValidationInfosWithValue( values, value);

            if (list == null)
            {
                return null;
            }

            if (list.Count == 0)
            {
                return null;
            }

            return list[0];
        }
    }

    internal class DynamicMaximumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMaximumWithValueRule(XmlNode node)
            : base(node, RuleType.DynamicMaximumWithValue)
        {
        }

        protected override bool CheckCount(int count, int currentCount)
        {
            // A value is valid while its occurrences stay at or below the limit: limit 2 accepts 1
            // or 2 and rejects 3.
            return count >= currentCount ? true : false; 
        }
    }

    internal class DynamicMinimumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMinimumWithValueRule(XmlNode node)
            : base(node, RuleType.DynamicMinimumWithValue)
        {
        }

        protected override bool CheckCount(int count, int currentCount)
        {
            // A value is valid once its occurrences reach the limit: limit 2 rejects a value seen
            // once. Values that never occur are not in the table, so they are never reported.
            return count <= currentCount ? true : false; 
        }
    }
}
