/*
 * Locates a leaf in the document and describes how its text is post-processed. DataSource and Leaf
 * combine into item, message and XPath forms, with UseTab inserting a tabPage step. Start, End and
 * the direction drive PerformSubstringOperation. AddInfo lets GetAdditionalInfo read an extra
 * string from a matched node.
 */
using System;
using System.Xml;

namespace CalraVia.SVM.Utility
{
    internal class NodesIdentifier
    {
        internal string DataSource { get; set; }
        internal string Leaf { get; set; }
        internal bool UseTab { get; set; }

        /// <summary>
        /// A negative value means unset, and IsStartSet and IsEndSet treat 0 as set.
        /// </summary>
        internal int Start { get; set; }
        internal int End { get; set; }
        internal AdditionalInfo AddInfo { get; set; }
        internal SubstringOperation SubstringOperationDirection { get; set; }

        internal NodesIdentifier()
        {
            DataSource = null;
            Leaf = null;
            Start = -1;
            End = -1;
            UseTab = false;

            AddInfo = null;

            SubstringOperationDirection = SubstringOperation.FromStartToEnd;
        }

        internal string GetItemLeaf()
        {
            // With no DataSource every path form collapses to the bare Leaf.
            if (string.IsNullOrEmpty(this.DataSource))
            {
                return this.Leaf;
            }

            // DataSource "ds" gives "ds/item", or "ds/tabPage/item" with UseTab.
            return this.UseTab ? string.Format("{0}/tabPage/item", this.DataSource) : string.Format("{0}/item", this.DataSource);
        }

        internal string GetWrongLeaf()
        {
            if (string.IsNullOrEmpty(this.DataSource))
            {
                return this.Leaf;
            }

            // The message form has no item step: "ds" and "name" give "ds/name".
            return this.DataSource + "/" + this.Leaf;
        }

        internal string GetLeafXPath()
        {
            if (string.IsNullOrEmpty(this.DataSource))
            {
                return this.Leaf;
            }

            // This is the XPath to the leaf under each item: "ds/item/name", or
            // "ds/tabPage/item/name" with UseTab.
            return this.UseTab ? string.Format("{0}/tabPage/item/{1}", this.DataSource, this.Leaf) : string.Format("{0}/item/{1}", this.DataSource, this.Leaf);
        }

        internal NodesIdentifier(string dataSource, string relativeLeaf, int start, int end, bool useTab, AdditionalInfo addInfo, SubstringOperation subOpDirection)
        {
            DataSource = dataSource;
            Leaf = relativeLeaf;
            Start = start;
            End = end;
            UseTab = useTab;
            AddInfo = addInfo;
            SubstringOperationDirection = subOpDirection;
        }

        internal bool IsStartSet()
        {
            return Start < 0 ? false : true;
        }

        internal bool IsEndSet()
        {
            return End < 0 ? false : true;
        }

        internal string GetAdditionalInfo(XmlNode n)
        {
            // No AddInfo means no extra string, signalled by null.
            if (AddInfo == null)
            {
                return null;
            }

            switch (AddInfo.InfoType)
            {
                // Attribute reads the named attribute. SubNode reads the inner text of the first
                // node matching ElementName as an XPath.
                case AdditionalInfoType.Attribute:
                    return n.Attributes[AddInfo.ElementName].Value;
                case AdditionalInfoType.SubNode:
                    return n.SelectSingleNode(AddInfo.ElementName).InnerText;
                default:
                    return null;
            }
        }

        /// <summary>
        /// The forward direction treats Start as the first index and End as the exclusive end; any
        /// other direction counts both from the end. For "ABCDEFGH" with Start 2 and End 5, forward
        /// gives "CDE". Reverse gives end 8-2=6 and start 8-5=3, so "DEF".
        /// </summary>
        internal static bool PerformSubstringOperation(string value, out string newValue, NodesIdentifier nid)
        {
            int l = value.Length;
            SubstringOperation op = nid.SubstringOperationDirection;

            int start;
            int end;

            start = 0;
            end = l;

            // With neither bound set, the text is returned unchanged and success is reported.
            if (!nid.IsEndSet() && !nid.IsStartSet())
            {
                newValue = value;
                return true;
            }

            // With only one bound set, the other stays at the string's edge: forward Start 2 on
            // "ABCDEFGH" gives "CDEFGH".
            if (nid.IsStartSet())
            {
                if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
                {
                    start = nid.Start;
                }
                else
                {
                    end = l - nid.Start;
                }
            }

            if (nid.IsEndSet())
            {
                if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
                {
                    end = nid.End;
                }
                else
                {
                    start = l - nid.End;
                }
            }

            // An empty or inverted window fails with newValue null instead of returning an empty
            // string, so forward Start 5 End 5 fails.
            if (end <= start)
            {
                newValue = null;
                return false;
            }

            // In reverse mode an End larger than the length makes start negative.
            if (end > l || start < 0)
            {
                newValue = null;
                return false;
            }

            newValue = value.Substring(start, (end - start));
            return true;
        }
    }
}
