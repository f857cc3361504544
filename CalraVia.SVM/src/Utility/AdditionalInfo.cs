/*
 * Describes where an extra identifying string sits on a matched node, as an attribute or a child
 * node, by type and name. The default points at the "id" attribute.
 */
using System;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
    internal class AdditionalInfo
    {
        internal AdditionalInfoType InfoType { get; set; }
        internal string ElementName { get; set; }

        internal AdditionalInfo()
        {
            InfoType = AdditionalInfoType.Attribute;
            ElementName = "id";
        }

        internal AdditionalInfo(AdditionalInfoType infoType, string elementName)
        {
            InfoType = infoType;
            ElementName = elementName;
        }

        internal static AdditionalInfoType TypeParser(string s)
        {
            // Case and surrounding spaces are ignored, so " SubNode" parses. Any other text throws
            // a localized BTException naming it.
            switch (s.ToLower().Trim())
            {
                case "attribute":
                    return AdditionalInfoType.Attribute;
                case "subnode":
                    return AdditionalInfoType.SubNode;
            }

            throw new BTException(Localize.GetString("err.AdditionalInfoTypeNotValid", s));
        }
    }
}
