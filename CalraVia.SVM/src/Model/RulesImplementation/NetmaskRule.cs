using CalraVia.SVM.Utility;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Model;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Netmask rule: every value of the leaf must be a subnet mask, four dotted octets of 0 to 255
    /// whose bits are all ones followed by all zeros (e.g. 255.255.240.0).
    /// </summary>
    internal class NetmaskRule : Rule
    {
        private NodesIdentifier _leaf;

        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="n">Nodo xml da cui prende le specifiche della regola</param>
        internal NetmaskRule(XmlNode n) : base(n, RuleType.NetMask)
        {
            _leaf = RuleParser.ParseNodeIdentifier(n.SelectSingleNode(SVMConstants.SVM_XML_LEAF));
        }

        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity projVal = new ProjectValidity();

            foreach (DynamicValidationInfos leafValue in SVMUtility.RetrieveValues(doc, _leaf))
            {
                if (!IsNetmask(leafValue.Value))
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = GetSeverity();
                    vi.ItemValidityDescription = GetErrorMessage(leafValue.Value, GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()));
                    vi.DataSource = GetWrongLeafDataSource(_leaf);
                    vi.RelativeLeaf = GetWrongLeafLeaf(_leaf);
                    vi.ItemId = leafValue.Id;
                    vi.Leaf = GetWrongLeaf(_leaf);
                    projVal.Add(vi);
                }
            }

            return projVal;
        }

        private static bool IsNetmask(string value)
        {
            string[] octets = value.Split('.');
            if (octets.Length != 4)
                return false;

            uint mask = 0;
            foreach (string octet in octets)
            {
                byte b;
                if (!byte.TryParse(octet, out b))
                    return false;
                mask = (mask << 8) | b;
            }

            // The inverted mask of a netmask is a run of low ones: adding one gives a power of two.
            uint hostBits = ~mask;
            return (hostBits & (hostBits + 1)) == 0;
        }
    }
}
