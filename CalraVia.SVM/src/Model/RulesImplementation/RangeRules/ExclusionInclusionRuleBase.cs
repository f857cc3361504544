/*
 * Range rule whose bounds are two fixed numbers from the rule's lower and upper child elements,
 * not values read from the document. The constructor parses and orders them once and reads the
 * leaf identifier; at validation every leaf value is tested against the same Range built from
 * these bounds.
 */
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    internal class ExclusionInclusionRuleBase : RangeRuleBase
    {
        protected ulong _lowerBound;
        protected ulong _upperBound;

        internal ExclusionInclusionRuleBase(XmlNode n, RuleType type)
            : base(n, type)
        {
            // Both bounds must be unsigned integers; the error message names the bad one.
            if (
                (
                    ! ulong.TryParse(n.SelectSingleNode(SVMConstants.SVM_XML_LOWERBOUND).InnerText, out _lowerBound) ||
                    ! ulong.TryParse(n.SelectSingleNode(SVMConstants.SVM_XML_UPPERBOUND).InnerText, out _upperBound)
                )
            )
            {
                // Reached when either parse fails; the lower bound is parsed again to name the
                // culprit: if it parses, the upper one must have failed, otherwise the lower one
                // is reported.
                throw new BTException(
                    string.Format(
                        Localize.GetString(
                            "err.IntegerValueRequired"),
                            ulong.TryParse(n.SelectSingleNode(SVMConstants.SVM_XML_LOWERBOUND).InnerText, out _lowerBound) ? SVMConstants.SVM_XML_UPPERBOUND : SVMConstants.SVM_XML_LOWERBOUND));
            }

            // Equal bounds are accepted; only an upper below the lower, e.g. lower 10 and upper 5,
            // is rejected.
            if (_upperBound < _lowerBound)
            {
                throw new BTException(
                    string.Format(
                        Localize.GetString(
                            "err.LowerBoundVsUpperBound"), 
                            this._lowerBound.ToString(), 
                            this._upperBound.ToString()));
            }

            _leafValues = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(SVMConstants.SVM_XML_LEAF));
        }

        /// <summary>
        /// Restituisce il range relativo a info
        /// </summary>
        /// <param name="info"></param>
        /// <returns></returns>
        protected override Range CreateRange(Utility.DynamicValidationInfos info)
        {
            // The item is not consulted: every value gets the same range with zero addenda.
            return new Range(this._rangeRuleType, this._lowerBound, this._upperBound);
        }

        /// <summary>
        /// Legge i bondi
        /// </summary>
        /// <param name="doc"></param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            base.ReadBoundValues(doc);
        }
    }
}
