using System.Xml;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Parser
{
    /// <summary>
    /// Reads the values of the model from the project document and writes them back. A leaf is
    /// the path of an element from the document (e.g. "project/plant/name"); a value is the
    /// content of that element, and a grid node's rows are the content of its data source.
    /// </summary>
    internal class XMLConfParser
    {
        /// <summary>
        /// Reads every parameter from its leaf (a missing element keeps the default) and the rows
        /// of every grid node from its data source.
        /// </summary>
        internal static void ReadAll(Entities model, XmlDocument prj)
        {
            model.GetAllParameters().ForEach(p =>
            {
                XmlNode node = p.Leaf.Trim().Length == 0 ? null : prj.SelectSingleNode(p.Leaf);
                if (node != null)
                    p.Value = node.InnerXml;
            });
            model.GetAllDynamicNodes().ForEach(node => node.Load(prj.SelectSingleNode(node.DataSource)));
        }

        /// <summary>
        /// Writes a value, or the XML of a grid node's rows, at the leaf; the elements of the path
        /// that are missing are created. A blank leaf writes nothing.
        /// </summary>
        internal static void SetLeaf(XmlDocument prj, string leaf, string valueOrXml)
        {
            if (string.IsNullOrEmpty(leaf) || leaf.Trim().Length == 0)
                return;
            SetNodeValue(GetOrCreateNode(prj, leaf), valueOrXml);
        }

        /// <summary>
        /// The element at the path under parent, created with the missing elements of the path.
        /// </summary>
        internal static XmlNode GetOrCreateNode(XmlNode parent, string path)
        {
            XmlDocument doc = parent as XmlDocument ?? parent.OwnerDocument;
            XmlNode node = parent;
            foreach (string name in path.Split('/'))
            {
                XmlNode child = node.SelectSingleNode(name);
                node = child ?? node.AppendChild(doc.CreateElement(name));
            }
            return node;
        }

        /// <summary>
        /// Sets the content of the element: the value as XML, or as text when it is not well
        /// formed (e.g. "R&amp;D" typed by the user).
        /// </summary>
        internal static void SetNodeValue(XmlNode node, string valueOrXml)
        {
            try
            {
                node.InnerXml = valueOrXml ?? string.Empty;
            }
            catch (XmlException)
            {
                node.InnerText = valueOrXml;
            }
        }
    }
}
