/*
 * Checks that each IP address and its router address fall in the same subnet under the matching
 * mask. The constructor reads three node identifiers from the ipAddress, subnetMask and
 * routerAddress children. Validate retrieves all three value lists, pairs a mask and a router with
 * each address by Id, compares the four dotted octets, and adds one ValidityItem per address that
 * fails.
 */
namespace CalraVia.SVM.Model.RulesImplementation.CustomRules
{
    using System;
    using System.Xml;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.SVM.Utility;
    using CalraVia.SVM.Parser;
    using System.Collections.Generic;
    using System.Collections;
    

    internal class SubnetMaskCheckRule : Rule
    {

        #region consts

        private const string ipAddress = "ipAddress";
        private const string subnetMask = "subnetMask";
        private const string routerAddress = "routerAddress";

        #endregion consts

         #region private memberes

        private NodesIdentifier _ipAddress;
        private NodesIdentifier _subnetMask;
        private NodesIdentifier _routerAddress;
        
        #endregion private memberes

        #region Public Methods

        /// <summary>
        /// Each child is found by SelectSingleNode with its plain name, so it must be a direct
        /// child element of the rule node.
        /// </summary>
        internal SubnetMaskCheckRule(XmlNode node) 
            : base(node, RuleType.SubnetMaskCheck)
        {
            _ipAddress = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(ipAddress));
            _subnetMask = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(subnetMask));
            _routerAddress = RuleParser.ParseNodeIdentifier(node.SelectSingleNode(routerAddress));
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity prjValidity = new ProjectValidity();
            List<DynamicValidationInfos> addressValues = SVMUtility.RetrieveValues(doc, _ipAddress);
            List<DynamicValidationInfos> subnetValues = SVMUtility.RetrieveValues(doc, _subnetMask);
            List<DynamicValidationInfos> routerValues = SVMUtility.RetrieveValues(doc, _routerAddress);

            foreach (DynamicValidationInfos dvi in addressValues)
            {
                string address = dvi.Value;
                // The mask and router are matched to the address by Id; when several share that
                // Id, only the first of each is used.
                List<DynamicValidationInfos> subnetInfoList = DynamicValidationInfos.GetValidationInfoById(dvi.Id, subnetValues);
                List<DynamicValidationInfos> routerInfoList = DynamicValidationInfos.GetValidationInfoById(dvi.Id, routerValues);
                
                // An address with no mask or no router under its Id is skipped and produces no
                // item.
                if (subnetInfoList.Count != 0 && routerInfoList.Count != 0)
                {
                    string subnetMask = subnetInfoList[0].Value;
                    string routerAddress = routerInfoList[0].Value;
                    
                    // The loop below reads indices 0 to 3, so each value needs at least four
                    // dot-separated parts; fewer raises IndexOutOfRangeException, and extra parts
                    // are ignored.
                    string[] arrAddr = address.Split('.');
                    string[] arrSubnet = subnetMask.Split('.');
                    string[] arrRouter = routerAddress.Split('.');
                   
                    bool error = false;
                    for (int i = 0; i < 4; i++)
                    {
                        // Prendiamo i 4 ottetti e facciamo la verifica
                        if (!CheckAddressesWithSubnetMask(arrAddr[i], arrRouter[i], arrSubnet[i]))
                            error = true;
                                           
                    }
                    if( error )
                    {
                        ValidityItem validityItem = new ValidityItem();
                        validityItem.Severity = GetSeverity();
                        string[] argomenti = GetErrorMessageArgs(htLeafDescription, address, routerAddress, subnetMask);
                        validityItem.ItemValidityDescription = GetErrorMessage(argomenti);
                        validityItem.DataSource = GetWrongLeafDataSource(_ipAddress);
                        validityItem.RelativeLeaf = GetWrongLeafLeaf(_ipAddress);
                        validityItem.ItemId = dvi.Id;
                        validityItem.Leaf = GetWrongLeaf(_ipAddress);
                        prjValidity.Add(validityItem);
                    }
                }
            
            }
            return prjValidity;
        } 

        #endregion Public Methods

        #region Private Memebers
        /// <summary>
        /// Parses each octet with int.Parse, which throws FormatException on non-numeric text; a
        /// value outside 0 to 255 returns false and counts as a mismatch. Otherwise both octets are
        /// ANDed with the mask octet: with mask 240, octets 10 and 14 both give 0 and match, while
        /// 20 gives 16 and does not.
        /// </summary>
        private static bool CheckAddressesWithSubnetMask(string saddress1, string saddress2, string ssubnetMask)
        {
            int address1 = int.Parse(saddress1);
            int address2 = int.Parse(saddress2);
            int subnetMask = int.Parse(ssubnetMask);

            if (address1 < 0 || address1 > 255)
                return false;

            if (address2 < 0 || address2 > 255)
                return false;

            if (subnetMask < 0 || subnetMask > 255)
                return false;
            

            return ((address1 & subnetMask) == (address2 & subnetMask));

        }

        /// <summary>
        /// Builds six message arguments for placeholders {0} to {5}, in the order ip description,
        /// address, router description, router, mask description, mask. The descriptions come from
        /// each identifier's own wrong leaf, not from the rule-wide WrongLeaf.
        /// </summary>
        protected string[] GetErrorMessageArgs(Hashtable htLeafDescription, string address, string router, string mask)
        {
            return new string[]{GetLeafDescription(htLeafDescription, _ipAddress.GetWrongLeaf()),
                            address,
                            GetLeafDescription(htLeafDescription, _routerAddress.GetWrongLeaf()),
                            router,
                            GetLeafDescription(htLeafDescription, _subnetMask.GetWrongLeaf()),
                            mask
            };
        }
        #endregion Private Memebers
    }
}
