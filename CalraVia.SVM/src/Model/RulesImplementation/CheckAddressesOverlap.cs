/*
 * Reports addresses that appear more than once across several configured address sources. The
 * constructor turns each child element of the rule node into one source, either a
 * lowerBound/upperBound/isSingle trio or a single leaf. Validate gathers the values of every
 * source into one list in source order, keeps only the repeats, and emits one ValidityItem per
 * repeat.
 */
namespace CalraVia.SVM.Model.RulesImplementation
{
    using calravia.common.SVM.src.utility;
    using System.Collections.Generic;
    using System.Xml;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.SVM.Parser;
    using CalraVia.SVM.Utility;

    internal class CheckAddressesOverlap : Rule
    {
        /// <summary>
        /// One entry per source element, in document order; Validate reads them in this order,
        /// which decides which occurrence counts as the first.
        /// </summary>
        private List<NodesIdentifierForAddressOverlap> nodeIdentifierList;

        internal CheckAddressesOverlap(XmlNode node)
            : base(node, RuleType.AddressesOverlap)
        {

            nodeIdentifierList = new List<NodesIdentifierForAddressOverlap>();
            foreach (XmlNode n in node.ChildNodes)
            {
                // Text and comment children, and the wrongLeaf read by Rule, are skipped; each other
                // element describes one source of addresses.
                if (n.NodeType == XmlNodeType.Element && n.Name != SVMConstants.SVM_XML_ATTR_WRONGLEAF)
                {
                    NodesIdentifier lowerBound = RuleParser.ParseNodeIdentifier(n, "lowerBound");
                    NodesIdentifier upperBound = RuleParser.ParseNodeIdentifier(n, "upperBound");
                    NodesIdentifier isSingle = RuleParser.ParseNodeIdentifier(n, "isSingle");

                    // Without a lowerBound child the element is treated as a plain leaf reference,
                    // and upperBound and isSingle are cleared so only the leaf drives value
                    // retrieval.
                    if (lowerBound == null) 
                        // per includere le <leaf>
                    {
                        lowerBound = RuleParser.ParseNodeIdentifier(n, SVMConstants.SVM_XML_LEAF);
                        upperBound = null;
                        isSingle = null;    
                    }
                    nodeIdentifierList.Add(new NodesIdentifierForAddressOverlap(lowerBound, upperBound, isSingle));
                }
            }

        }

        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            List<AddressOverlapInfo> sValues = new List<AddressOverlapInfo>();
            foreach (NodesIdentifierForAddressOverlap ni in this.nodeIdentifierList)
            {
                sValues.AddRange(ni.GetValues(doc));
            }

            sValues = FilterOverlapInfoList(sValues);
            ProjectValidity prjVal = new ProjectValidity();
            // Each item points at the source that produced the repeated value and uses that value
            // as the only message argument.
            sValues.ForEach(overlap =>
                {
                    ValidityItem item = new ValidityItem();
                    item.ItemId = overlap.Id;
                    item.Severity = GetSeverity();

                    item.ItemValidityDescription = GetErrorMessage(overlap.Value);
                    item.Leaf = GetWrongLeaf(overlap.NodeIdentifier);
                    item.DataSource = GetWrongLeafDataSource(overlap.NodeIdentifier);
                    item.RelativeLeaf = GetWrongLeafLeaf(overlap.NodeIdentifier);
                    prjVal.Add(item);

                });
            return prjVal;
        }

        /// <summary>
        /// Returns every entry whose Value already appeared earlier in the list, comparing strings
        /// exactly; first occurrences are dropped. For values A, B, A, A the result holds the
        /// second and third A, and a list with no repeats returns empty.
        /// </summary>
        private List<AddressOverlapInfo> FilterOverlapInfoList(List<AddressOverlapInfo> overlaps)
        {
            List<string> valueList = new List<string>();
            List<AddressOverlapInfo> retList = new List<AddressOverlapInfo>();
            
            overlaps.ForEach(overlapInfo =>
                {
                    if (valueList.Contains(overlapInfo.Value))
                        retList.Add(overlapInfo);
                    else
                        valueList.Add(overlapInfo.Value);

                }
                );
            
            return retList;
        } 
    }
}
