using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Windows.Forms;
using System.Xml;
using CalraVia.GUI.Template.v2.TreeView;

namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// The application's look: the styles of the theme file (a zip holding one XML file), applied to
    /// the controls by their Tag and to the tree nodes by their class. The XML is
    /// &lt;theme&gt;&lt;style key="standardForm/tableLayoutPanel" backColor="#F0F0F0" foreColor="Black"
    /// fontStyle="Bold"/&gt;...&lt;/theme&gt;; each attribute is optional, colours are names or #RRGGBB.
    /// A control or node with no style keeps its look.
    /// </summary>
    public class BTThemeParser
    {
        private readonly Dictionary<string, XmlElement> _styles = new Dictionary<string, XmlElement>();

        private BTThemeParser(Stream themeXml)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(themeXml);
            foreach (XmlElement style in doc.SelectNodes("theme/style"))
                _styles[style.GetAttribute("key")] = style;
        }

        /// <summary>
        /// True for right-to-left languages: the forms themed afterwards are laid out from the right.
        /// </summary>
        public bool RightToLeft { get; set; }

        /// <summary>
        /// Reads the theme from the zip in the themes folder, else from the one beside the program,
        /// else from the installation folder.
        /// </summary>
        public static BTThemeParser CreateInstance(string swName, string themesFolder, string themeZip, string exeDir, string installFolder, short logLevel, LogComponentLevels logComponentLevel)
        {
            foreach (string folder in new[] { themesFolder, exeDir, installFolder })
            {
                string path = string.IsNullOrEmpty(folder) ? null : Path.Combine(folder, themeZip);
                if (path == null || !File.Exists(path))
                    continue;

                using (ZipArchive zip = ZipFile.OpenRead(path))
                {
                    ZipArchiveEntry entry = zip.Entries[0];
                    using (Stream xml = entry.Open())
                    {
                        return new BTThemeParser(xml);
                    }
                }
            }

            throw new FileNotFoundException(string.Format("{0}: theme {1} not found", swName, themeZip), themeZip);
        }

        /// <summary>
        /// Styles the control, its children and, in a tree, its nodes.
        /// </summary>
        public void ApplyTheme(Control control)
        {
            if (control is Form)
                control.RightToLeft = RightToLeft ? System.Windows.Forms.RightToLeft.Yes : System.Windows.Forms.RightToLeft.No;

            XmlElement style;
            if (control.Tag is string && _styles.TryGetValue((string)control.Tag, out style))
            {
                Color color;
                if (TryGetColor(style, "backColor", out color))
                    control.BackColor = color;
                if (TryGetColor(style, "foreColor", out color))
                    control.ForeColor = color;
                if (style.HasAttribute("fontStyle"))
                    control.Font = new Font(control.Font, GetFontStyle(style));
            }

            System.Windows.Forms.TreeView tree = control as System.Windows.Forms.TreeView;
            if (tree != null)
                ApplyTheme(tree.Nodes);

            foreach (Control child in control.Controls)
                ApplyTheme(child);
        }

        private void ApplyTheme(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                BTTreeNode btNode = node as BTTreeNode;
                XmlElement style;
                if (btNode != null && btNode.NodeClass != null && _styles.TryGetValue(btNode.NodeClass, out style))
                {
                    Color color;
                    node.ForeColor = TryGetColor(style, "foreColor", out color) ? color : Color.Empty;
                    node.BackColor = TryGetColor(style, "backColor", out color) ? color : Color.Empty;
                    node.NodeFont = style.HasAttribute("fontStyle") && node.TreeView != null ? new Font(node.TreeView.Font, GetFontStyle(style)) : null;
                }

                ApplyTheme(node.Nodes);
            }
        }

        private static bool TryGetColor(XmlElement style, string attribute, out Color color)
        {
            color = Color.Empty;
            if (!style.HasAttribute(attribute))
                return false;

            color = ColorTranslator.FromHtml(style.GetAttribute(attribute));
            return true;
        }

        private static FontStyle GetFontStyle(XmlElement style)
        {
            return (FontStyle)Enum.Parse(typeof(FontStyle), style.GetAttribute("fontStyle"));
        }
    }
}
