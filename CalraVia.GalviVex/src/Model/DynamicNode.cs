using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Parser;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A grid node: rows of its entity model, kept in tab pages, read from and written to the
    /// element of its data source in the project. In the project the rows are item elements
    /// (attribute id), inside tabPage elements (attribute name) when the node has tab pages.
    /// </summary>
    internal class DynamicNode : Node
    {
        private const string XML_TABPAGE = "tabPage";
        private const string XML_ITEM = "item";
        private const string XML_ID = "id";
        private const string XML_NAME = "name";

        internal DynamicNode()
        {
            Mode = NodeViewMode.Grid;
            Enabled = true;
            Rows = new List<GridEntity>();
            TabPages = new List<PMTabPage>();
        }

        /// <summary>
        /// Path of the element that holds the rows in the project.
        /// </summary>
        internal string DataSource { get; set; }

        internal Editing Editing { get; set; }

        internal GridEntityModel EntityModel { get; set; }

        /// <summary>
        /// False while an event keeps the node from being edited.
        /// </summary>
        internal bool Enabled { get; set; }

        internal List<GridEntity> Rows { get; private set; }

        internal List<PMTabPage> TabPages { get; private set; }

        internal int GetNumberOfEntities()
        {
            return Rows.Count;
        }

        /// <summary>
        /// The tab page of a row; null when there is no row of that id.
        /// </summary>
        internal PMTabPage GetTabPageFromEntityId(int entityId)
        {
            GridEntity row = Rows.Find(r => r.Id == entityId);
            return row == null ? null : TabPages.Find(page => page.Id == row.TabPageId);
        }

        internal List<GridEntity> GetRows(PMTabPage page)
        {
            return Rows.Where(row => row.TabPageId == page.Id).OrderBy(row => row.Order).ToList();
        }

        internal void Clear()
        {
            Rows.Clear();
            TabPages.Clear();
        }

        /// <summary>
        /// Reads the rows from the data source element of the project (null: no rows); there is
        /// always at least one page, and at least MinPages when the node has tab pages.
        /// </summary>
        internal void Load(XmlNode dataSourceNode)
        {
            Clear();
            if (dataSourceNode != null && Editing.TabPages != null)
            {
                foreach (XmlNode pageNode in dataSourceNode.SelectNodes(XML_TABPAGE))
                {
                    PMTabPage page = AddTabPage(pageNode.Attributes[XML_NAME] == null ? null : pageNode.Attributes[XML_NAME].Value);
                    foreach (XmlNode itemNode in pageNode.SelectNodes(XML_ITEM))
                        AddRow(page, itemNode);
                }
            }
            while (TabPages.Count < Math.Max(1, Editing.TabPages == null ? 1 : Editing.MinPages))
                AddTabPage(null);
            if (dataSourceNode != null)
            {
                foreach (XmlNode itemNode in dataSourceNode.SelectNodes(XML_ITEM))
                    AddRow(TabPages[0], itemNode);
            }
        }

        /// <summary>
        /// Adds a row to the page: read from itemNode, or with the default values when it is null.
        /// </summary>
        internal GridEntity AddRow(PMTabPage page, XmlNode itemNode)
        {
            int id;
            if (itemNode == null || itemNode.Attributes[XML_ID] == null || !int.TryParse(itemNode.Attributes[XML_ID].Value, out id))
                id = Rows.Count == 0 ? 1 : Rows.Max(row => row.Id) + 1;
            GridEntity newRow = itemNode == null ? new GridEntity(EntityModel, Rows.Count, id) : new GridEntity(EntityModel, itemNode, Rows.Count, id);
            newRow.TabPageId = page.Id;
            Rows.Add(newRow);
            return newRow;
        }

        internal void RemoveRow(GridEntity row)
        {
            Rows.Remove(row);
        }

        /// <summary>
        /// Adds a page at the end; a null name gives "Page n".
        /// </summary>
        internal PMTabPage AddTabPage(string name)
        {
            int id = TabPages.Count == 0 ? 1 : TabPages.Max(page => page.Id) + 1;
            PMTabPage newPage = new PMTabPage(id, name ?? Localize.GetString("GalviVex.TabPage", (TabPages.Count + 1).ToString()), TabPages.Count);
            TabPages.Add(newPage);
            return newPage;
        }

        /// <summary>
        /// Removes the page and its rows.
        /// </summary>
        internal void RemoveTabPage(PMTabPage page)
        {
            TabPages.Remove(page);
            Rows.RemoveAll(row => row.TabPageId == page.Id);
        }

        internal bool CanAddRow(PMTabPage page)
        {
            return Enabled && Editing.AddOrRemoveItem && Rows.Count < Editing.MaxItems &&
                (Editing.TabPages == null || GetRows(page).Count < Editing.TabPages.MaxItemsInPage);
        }

        internal bool CanRemoveRow(PMTabPage page)
        {
            return Enabled && Editing.AddOrRemoveItem && GetRows(page).Count > (Editing.TabPages == null ? 0 : Editing.TabPages.MinItemsInPage);
        }

        internal bool CanAddTabPage()
        {
            return Enabled && Editing.TabPages != null && TabPages.Count < Editing.MaxPages;
        }

        internal bool CanRemoveTabPage()
        {
            return Enabled && Editing.TabPages != null && TabPages.Count > Math.Max(1, Editing.MinPages);
        }

        /// <summary>
        /// The content of the data source element: the rows with their cells, page by page.
        /// </summary>
        internal string ToXml()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement(XML_ITEM);
            foreach (PMTabPage page in TabPages.OrderBy(p => p.Order))
            {
                XmlElement parent = root;
                if (Editing.TabPages != null)
                {
                    parent = doc.CreateElement(XML_TABPAGE);
                    parent.SetAttribute(XML_NAME, page.Name);
                    root.AppendChild(parent);
                }
                foreach (GridEntity row in GetRows(page))
                {
                    XmlElement item = doc.CreateElement(XML_ITEM);
                    item.SetAttribute(XML_ID, row.Id.ToString());
                    parent.AppendChild(item);
                    row.Entities.ForEach(cell => XMLConfParser.SetNodeValue(XMLConfParser.GetOrCreateNode(item, cell.Model.RelativeLeaf), cell.Value));
                }
            }
            return root.InnerXml;
        }
    }
}
