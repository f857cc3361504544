/*
 * Checks that every value at a leaf lies inside, or outside, a range that a subclass builds for
 * each value. The constructor maps the rule type onto in-range or out-of-range. Validate first
 * calls ReadBoundValues, which subclasses can extend. For each value it then creates the Range,
 * parses the value as an unsigned 64-bit integer and evaluates it, adding one ValidityItem with
 * the item's Id for each failure.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class RangeRuleBase : Rule
    {
        protected RangeRuleType _rangeRuleType;
        protected List<DynamicValidationInfos> _leafValuesList;
        /// <summary>
        /// Not assigned by this constructor. ReadBoundValues and the error items read it, so it
        /// must be set before Validate runs.
        /// </summary>
        protected NodesIdentifier _leafValues;

        internal RangeRuleBase(XmlNode n, RuleType rtype)
            : base(n, rtype)
        {
            // Rule types other than these six leave _rangeRuleType at its default value.
            switch (rtype)
            {
                case RuleType.InRange:
                case RuleType.Inclusion:
                case RuleType.ComplexInRange:
                    _rangeRuleType = RangeRuleType.InRange;
                    break;

                case RuleType.OutOfRange:
                case RuleType.Exclusion:
                case RuleType.ComplexOutOfRange:
                    _rangeRuleType = RangeRuleType.OutOfRange;
                    break;
            }
        }

        internal override CalraVia.Core.Validation.ProjectsValidity.ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();
            
            ReadBoundValues(doc);

            foreach (DynamicValidationInfos leafValue in _leafValuesList)
            {
                // The range is built before parsing, so its bounds can appear in the message even
                // when the value is not a number.
                Range r = CreateRange(leafValue);
                ulong value;
                // Empty text, a minus sign, a decimal point or a number above ulong.MaxValue fail
                // here. Such values, like "-3" or "1.5", are reported as invalid without calling
                // Evaluate.
                bool isValid = ulong.TryParse(leafValue.Value, out value);

                if (isValid)
                {
                    isValid = r.Evaluate(value);
                }

                if (!isValid)
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    // Arguments in order are the actual text, the leaf description, the real lower
                    // bound and the real upper bound.
                    string[] args = GetErrorMessageArgs(leafValue.Value, htLeafDescription, r.RealLBound.ToString(), r.RealUBound.ToString());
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

        protected virtual Range CreateRange(DynamicValidationInfos info)
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Runs on each Validate so changes to the document are seen. Overrides that also read
        /// bounds must still fill _leafValuesList, since Validate iterates it.
        /// </summary>
        protected virtual void ReadBoundValues(XmlDocument doc)
        {
            _leafValuesList = SVMUtility.RetrieveValues(doc, _leafValues);
        }

        protected virtual string[] GetErrorMessageArgs(string actualValue, System.Collections.Hashtable htLeafDescriptions, string lb, string ub)
        {
            return new string[] {actualValue, 
                                GetLeafDescription(htLeafDescriptions,_leafValues.GetWrongLeaf()),
                                lb, ub};
        }
    }
}
