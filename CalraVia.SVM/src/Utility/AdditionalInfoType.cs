/*
 * Names two kinds of additional information: an attribute or a sub-node.
 */
using System;


namespace CalraVia.SVM.Utility
{
    internal enum AdditionalInfoType
    {
        Attribute, 
        SubNode
    }
}
