using System.Collections.Generic;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Rappresenta un presupposto fra due value, confrontando un valore numerico con un range
    /// E' usata nelle regole di inRange e outOfRange
    /// </summary>
    internal class RangeRule : RangeRuleBase
    {
        /// <summary>
        /// Identificatore della foglia con il valore dell'estremo inferiore del range
        /// </summary>
        protected NodesIdentifier _lowerBoudLeaf;
        /// <summary>
        /// Identificatore della foglia con il valore dell'estremo superiore del range
        /// </summary>
        protected NodesIdentifier _upperBoudLeaf;
        /// <summary>
        /// Valori letti per la lower bound
        /// </summary>
        protected List<DynamicValidationInfos> _lowerBounds;
        /// <summary>
        /// Valori letti per la upper bound
        /// </summary>
        protected List<DynamicValidationInfos> _upperBounds;

         /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="node">Nodo xml da cui prende le specifiche della regola</param>
        /// <param name="rtype">Tipo della regola</param>
        internal RangeRule(XmlNode node, RuleType rtype) : base(node, rtype)
        {
            // The three leaf identifiers are read from child nodes of the rule; a missing child
            // makes SelectSingleNode return null and the parse fails, while a child without the
            // leaf attribute yields a null identifier.
            _lowerBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_LOWERBOUNDLEAF));
            _upperBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_UPPERBOUNDLEAF));
            // The value under test comes from the slaveLeaf node, while the bounds come from the
            // two master leaves.
            _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(SVMConstants.SVM_XML_SLAVELEAF));
        }

        /// <summary>
        /// Valida il nodo xml passato come parametro
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="htLeafDescription">Hastable contenente le descrizioni delle foglie se disponibili</param>
        /// <returns>Oggetto ProjectValidity, contenente l'esito della validazione e una lista degli eventuali errori riscontrati</returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity pv = new ProjectValidity();

            // Bounds must be read before the loop because CreateRange looks them up by item id in
            // the lists filled here.
            ReadBoundValues(doc);

            foreach (DynamicValidationInfos dvi in this._leafValuesList)
            {
                // The range is built before the numeric check, so a missing bound fails here even
                // when the value would also be rejected.
                Range r = CreateRange(dvi);

                //Se non è un valore numerico dà errore
                ulong value;
                // A non-numeric or negative value stops the whole validation with an exception
                // instead of producing a validity item.
                if (!ulong.TryParse(dvi.Value, out value))
                {
                    throw new BTException(
                        string.Format(
                            CalraVia.SVM.Localization.Localize.GetString(
                                "SVM.Messages.Numeric"),
                            GetLeafDescription(htLeafDescription, _leafValues.GetWrongLeaf()), dvi.Value));
                }


                // An item is reported only when the range rejects it; the message shows the real
                // bounds, addenda included.
                if (!r.Evaluate(value))
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    vi.Leaf = GetWrongLeaf(_leafValues);

                    string[] args = GetErrorMessageArgs(
                        dvi.Value,
                        htLeafDescription,
                        r.RealLBound.ToString(),
                        r.RealUBound.ToString());
                    vi.ItemValidityDescription = GetErrorMessage(args); //Messaggio della regola fallita
                    vi.DataSource = GetWrongLeafDataSource(_leafValues);
                    vi.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    // The item id ties the reported error to the configuration element that
                    // produced the value.
                    vi.ItemId = dvi.Id;
                    pv.Add(vi);
                }
            }

            return pv;
        }

        /// <summary>
        /// Restituisce il range relativo a dvi
        /// </summary>
        /// <param name="dvi"></param>
        /// <returns></returns>
        protected virtual Range CreateRange(DynamicValidationInfos dvi)
        {
            // Each item gets its own bounds, found by the same id in the bound lists.
            ulong lb = this.GetBound(dvi.Id, this._lowerBounds);
            ulong ub = this.GetBound(dvi.Id, this._upperBounds);
            return new Range(this._rangeRuleType, lb, ub);
        }

        /// <summary>
        /// Legge i bondi
        /// </summary>
        /// <param name="doc"></param>
        protected virtual void ReadBoundValues(XmlDocument doc)
        {
            // A null bound identifier gives an empty list rather than an error.
            _lowerBounds = SVMUtility.RetrieveValues(doc, _lowerBoudLeaf);
            _upperBounds = SVMUtility.RetrieveValues(doc, _upperBoudLeaf);

            // The base class is called last, after both bound lists are filled.
            base.ReadBoundValues(doc);
        }
    }
}
