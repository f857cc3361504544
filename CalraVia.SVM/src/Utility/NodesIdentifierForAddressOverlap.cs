using System;
using System.Collections.Generic;
using System.Xml;

using CalraVia.SVM.Utility;

namespace calravia.common.SVM.src.utility
{
    /// <summary>
    /// Rappresenta le informazioni riguardanti le foglie degli item necessarie ad eseguire la regola
    /// </summary>
    internal class NodesIdentifierForAddressOverlap
    {
        /// <summary>
        /// Leaf whose value tells whether an item is a single address or a range.
        /// </summary>
        private NodesIdentifier _isSingleNode;
        private NodesIdentifier _lowerBoundNode;
        private NodesIdentifier _upperBoundNode;
        /// <summary>
        /// An isSingle value of "0" means the item is a range; any other value means a single
        /// address.
        /// </summary>
        private string _isSingleNodeValue = "0";


        internal NodesIdentifierForAddressOverlap(NodesIdentifier lowerBoundNode, NodesIdentifier upperBoundNode, NodesIdentifier isSingleNode)
        {
            this._lowerBoundNode = lowerBoundNode;
            this._upperBoundNode = upperBoundNode;
            this._isSingleNode = isSingleNode;
        }
        internal NodesIdentifierForAddressOverlap()
        {
            this._isSingleNode = null;
            this._lowerBoundNode = null;
            this._upperBoundNode = null;
        }


        /// <summary>
        /// Expands every item into the list of addresses it occupies, so overlaps can be found by
        /// comparing values.
        /// </summary>
        internal List<AddressOverlapInfo> GetValues(XmlDocument doc)
        {
            List<AddressOverlapInfo> aoiList = new List<AddressOverlapInfo>();

            // elenco dei nodi isSingle
            List<DynamicValidationInfos> dviIsSingleList = SVMUtility.RetrieveValues(doc, this._isSingleNode);
            // elenco dei nodi lowerBoud
            List<DynamicValidationInfos> dviLbList = SVMUtility.RetrieveValues(doc, this._lowerBoundNode);
            // elenco dei nodi upperBound
            List<DynamicValidationInfos> dviUbList = SVMUtility.RetrieveValues(doc, this._upperBoundNode);
        
            // Without an isSingle leaf, every item that has an upper bound is treated as a range.
            bool areIsSingle = dviIsSingleList.Count > 0;
            bool areUbound = dviUbList.Count > 0;

            // per tutti i lowerBound
            foreach(DynamicValidationInfos dviLb in dviLbList)
            {
                string ubValue = null;
                string isSingleValue = null;

                // ripescare il valore di isSingleNode
                if (areIsSingle)
                {
                    // Each lower bound must have an isSingle value with the same id, otherwise
                    // reading its Value fails.
                    isSingleValue = DynamicValidationInfos.GetSingleValidationInfoById(dviLb.Id, dviIsSingleList).Value;

                    if(areUbound && isSingleValue.Equals(this._isSingleNodeValue))
                    {
                        ubValue = DynamicValidationInfos.GetSingleValidationInfoById(dviLb.Id, dviUbList).Value;
                    }
                }
                else if(areUbound)
                {
                    // ripecace il valore di ubound corrispondente
                    ubValue = DynamicValidationInfos.GetSingleValidationInfoById(dviLb.Id, dviUbList).Value;
                }

                // With no upper bound, the item contributes only its lower address.
                if(ubValue==null)
                {
                     // non c'è l'upperBoundNode ora effettuo il check sul singolo indirizzo
                     aoiList.Add(new AddressOverlapInfo(dviLb.Value, dviLb.Id, this._lowerBoundNode));
                    }
                else
                {
                    // c'è l'isSingleNode a false e anche l'upperBounNode,effettuo il check sul range
                    int ub = int.Parse(ubValue);
                    // The range is inclusive, for example 5 to 7 gives 5, 6 and 7; when the upper
                    // bound is below the lower one, it gives nothing. Values must fit in an int.
                    for (int ubValueInt = int.Parse(dviLb.Value); ubValueInt <= ub; ubValueInt++)
                    {
                        // Every expanded address keeps the lower-bound identifier and the item id,
                        // so an error points back to that item.
                        aoiList.Add(new AddressOverlapInfo(ubValueInt.ToString (), dviLb.Id, this._lowerBoundNode));
                    }
                }
           }

            return aoiList;
        }
    }
    internal class AddressOverlapInfo
    {
        internal string Value { get; set; }
        internal string Id { get; set; }
        internal NodesIdentifier NodeIdentifier { get; set; }

        /// <summary>
        /// Istanzia un oggetto di tipo AddressOverlapInfo
        /// </summary>
        /// <param name="value">Valore</param>
        /// <param name="id">Identificativo dell'item</param>
        /// <param name="nid">Identificatore della foglia</param>
        internal AddressOverlapInfo(string value, string id, NodesIdentifier nid)
        {
            this.Value = value;
            this.Id = id;
            this.NodeIdentifier = nid;
        }
    }
}
