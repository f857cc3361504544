using System.Collections.Generic;
using System.Xml;

using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Range rule whose bounds are each the sum of a bound leaf and an addendum leaf, all matched
    /// by item id.
    /// </summary>
    internal class ComplexRangeRule : RangeRule
    {
        private NodesIdentifier _lowerBoudLeafAddendum;
        /// <summary>
        /// Identificatore della foglia con l'aggiunta per il valore dell'estremo superiore del range
        /// </summary>
        protected NodesIdentifier _upperBoudLeafAddendum;

        private List<DynamicValidationInfos> _lowerBoundAdds;

        /// <summary>
        /// Valori letti per l'addendo del bound superiore
        /// </summary>
        private List<DynamicValidationInfos> _upperBoundAdds;

        internal ComplexRangeRule(XmlNode node, RuleType rtype) : base(node, rtype)
        {
            // A missing addendum child node makes SelectSingleNode return null, and the
            // constructor then fails to parse the rule.
            _lowerBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_LOWERBOUNDLEAFADDENDUM));
            _upperBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_UPPERBOUNDLEAFADDENDUM));
        }

        /// <summary>
        /// Restituisce il range relativo a dvi
        /// </summary>
        /// <param name="dvi"></param>
        /// <returns></returns>
        protected override Range CreateRange(DynamicValidationInfos dvi)
        {
            ulong lb = this.GetBound(dvi.Id, this._lowerBounds);
            ulong ub = this.GetBound(dvi.Id, this._upperBounds);
            // With the addenda, for example a lower bound of 10 plus an addendum of 5 gives a real
            // lower bound of 15.
            ulong addLb = this.GetBound(dvi.Id, this._lowerBoundAdds);
            ulong addUb = this.GetBound(dvi.Id, this._upperBoundAdds);
            return new Range(this._rangeRuleType, lb, ub, addLb, addUb);
        }

        /// <summary>
        /// Legge i bondi
        /// </summary>
        /// <param name="doc"></param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            // Bounds are read first, then the addenda, so all four lists are ready before
            // CreateRange runs.
            base.ReadBoundValues(doc);

            _lowerBoundAdds = SVMUtility.RetrieveValues(doc, _lowerBoudLeafAddendum);
            _upperBoundAdds = SVMUtility.RetrieveValues(doc, _upperBoudLeafAddendum);
        }
    }
}
