/*
 * Turns a step's layout XML into columns the UI can look up by position. Layout walks the node's
 * children, building a Column for each column element and a SplitterColumn for each splitter
 * element. It stores them in a Hashtable keyed by Id and numbers them in document order. Other
 * child nodes are skipped, and a layout with more than one splitter raises a localized BTException
 * once all children are parsed. A splitter carries the ids and sizes of its two panels, each read
 * with the same width parser as a column.
 */
using System;
using System.Collections;
using System.Text;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Model
{
    internal class Column
    {
        internal Int32 Order { get; set; }
        internal ColumnType Type { get; set; }
        internal Int32 Id { get; set; }
        internal Int32 Width { get; set; }
        internal WidthType WType { get; set; }

        internal Column()
        {
            // Zero values and Unknown types mark a column built without XML.
            this.Width = 0;
            this.Id = 0;
            this.Order = 0;
            this.Type = ColumnType.Unknown;
            this.WType = WidthType.Unknown;
        }

        internal Column(ColumnType type, Int32 id, Int32 width, WidthType widthType, Int32 order)
        {
            this.Type = type;
            this.Id = id;
            this.Width = width;
            this.WType = widthType;
            this.Order = order;
        }

        internal Column(XmlNode node, Int32 order)
        {
            // Any failure in this block, such as a missing width or id attribute or an id that is
            // not an integer, is rethrown as a BTException whose localized message includes the
            // node's outer XML.
            try
            {
                String rawWidt = node.Attributes["width"].Value;
                Int32 width;
                WType = Utility.SDCUtility.GetWidthAndType(rawWidt, out width);
                Width = width;
                Id = Int32.Parse(node.Attributes["id"].Value);
                Type = ColumnType.Normal;
                Order = order;
            }
            catch
            {
                throw new CalraVia.Core.Exceptions.BTException(String.Format(Localize.GetString("err.xml.columnNotCorrect"), node.OuterXml));
            }
        }
    }

    internal class SplitterColumn : Column
    {
        private const String SDC_XML_PANEL1 = "panel1";
        private const String SDC_XML_PANEL2 = "panel2";

        internal Int32 Panel1Id { get; set; }
        internal Int32 Panel2Id { get; set; }
        internal Int32 Panel1MinSize { get; set; }
        internal Int32 Panel2MinSize { get; set; }
        internal Int32 Panel1StartSize { get; set; }
        internal Int32 Panel2StartSize { get; set; }
        internal WidthType Panel1WidthType { get; set; }
        internal WidthType Panel2WidthType { get; set; }

        internal SplitterColumn(ColumnType type, Int32 id, Int32 width, WidthType widthType, Int32 order,
                                Int32 panel1Id, Int32 panel2Id, Int32 panel1MinSize, Int32 panel2MinSize, Int32 panel1StartSize, Int32 panel2StartSize)
            : base(type, id, width, widthType, order)
        {
            // Both panel width types are fixed to Percentuage, and Type is forced to Splitter
            // whatever type the caller passed to the base constructor.
            this.Panel1WidthType = this.Panel2WidthType = WidthType.Percentuage;
            this.Type = ColumnType.Splitter;
            this.Panel1MinSize = panel1MinSize;
            this.Panel2MinSize = panel2MinSize;
            this.Panel1Id = panel1Id;
            this.Panel2Id = panel2Id;
            this.Panel1StartSize = panel1StartSize;
            this.Panel2StartSize = panel2StartSize;
        }

        /// <summary>
        /// Unlike Column, parse errors here are not wrapped, so a missing panel1/panel2 child or
        /// attribute escapes as the raw framework exception. The splitter has no id of its own: it
        /// takes the id of its first panel, which no column shares.
        /// </summary>
        internal SplitterColumn(XmlNode node, Int32 order)
        {
            this.Type = ColumnType.Splitter;
            Order = order;
            String rawWidt = node.Attributes["width"].Value;
            Int32 width;
            WType = Utility.SDCUtility.GetWidthAndType(rawWidt, out width);
            Width = width;
            XmlNode panel1Node = node.SelectSingleNode(SDC_XML_PANEL1);
            Panel1Id = Int32.Parse(panel1Node.Attributes["id"].Value);
            Id = Panel1Id;
            Int32 panelWidth = 0;
            Panel1WidthType = Utility.SDCUtility.GetWidthAndType(panel1Node.Attributes["startWidth"].Value, out panelWidth);
            Panel1StartSize = panelWidth;
            // Minimum sizes keep only the number; the width type returned by the parser is
            // discarded, and panelWidth is reused across all four reads.
            Utility.SDCUtility.GetWidthAndType(panel1Node.Attributes["minSize"].Value, out panelWidth);
            Panel1MinSize = panelWidth;
            XmlNode panel2Node = node.SelectSingleNode(SDC_XML_PANEL2);
            Panel2Id = Int32.Parse(panel2Node.Attributes["id"].Value);
            Panel2WidthType = Utility.SDCUtility.GetWidthAndType(panel2Node.Attributes["startWidth"].Value, out panelWidth);
            Panel2StartSize = panelWidth;
            Utility.SDCUtility.GetWidthAndType(panel2Node.Attributes["minSize"].Value, out panelWidth);
            Panel2MinSize = panelWidth;
        }
    }

    internal class Layout
    {
        private const String SDC_XML_SPLITTER = "splitter";
        private Hashtable _htColumns = new Hashtable();

        internal Layout(XmlNode node)
        {
            // A null node gives an empty layout with zero columns rather than an error.
            if (node == null)
                return;
            XmlNodeList columnList = node.ChildNodes;
            // order advances only for recognised elements, so for the children column, comment,
            // splitter, column the three columns get positions 0, 1 and 2.
            Int32 order = 0;
            Int32 numSplitters = 0;
            foreach (XmlNode n in columnList)
            {
                Column c = null;
                switch (n.Name)
                {
                    case "column": c = new Column(n, order++); break;
                    case SDC_XML_SPLITTER:
                        numSplitters++;
                        c = new SplitterColumn(n, order++); break;
                }
                if (c != null)
                {
                    // Hashtable.Add throws on a duplicate Id, so two columns sharing an id stop
                    // the load.
                    _htColumns.Add(c.Id, c);
                }
            }
            // Checked after the loop, so every column has been parsed before a second splitter is
            // rejected.
            if (numSplitters > 1)
            {
                throw new Core.Exceptions.BTException(Localize.GetString("err.OnlyOneSplitterInStep"));
            }
        }

        internal Int32 GetNumberOfColumns()
        {
            return this._htColumns.Count;
        }

        /// <summary>
        /// Scans the table linearly. Each stored column has its own position, so at most one
        /// matches, and a position outside 0 to count-1 returns null.
        /// </summary>
        internal Column GetColumnByPosition(Int32 pos)
        {
            foreach (DictionaryEntry de in this._htColumns)
            {
                if ((de.Value as Column).Order == pos)
                {
                    return de.Value as Column;
                }
            }
            return null;
        }
    }
}
