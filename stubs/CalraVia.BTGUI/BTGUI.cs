// Stand-in for the product's embedded project editor CalraVia.BTGUI.BTGUI, which is not in the
// repository. Only the members the step panel calls are here: a plain control that shows the project
// document as a tree of its elements and attributes with their values and lets the user change them.
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTGUI
{
    /// <summary>
    /// Tree of the project document; a leaf (an attribute, or an element without child elements)
    /// shows its value, which the box below the tree changes.
    /// </summary>
    public class BTGUI : UserControl
    {
        public event ProjectModifiedEventHandler ProjectModified;
        public event DrawingInProgressEventHandler DrawStarted;
        public event DrawingInProgressEventHandler DrawEnded;
        public event ProjectValidationCompletedHandler ProjectValidationCompleted;
        public event NewCfgFileGeneratedHandler NewCfgFileGenerated;
        public event BTGUIButtonsStatusChangedHandler BTGUIButtonsStatusChanged;

        private readonly TreeView _tree = new TreeView();
        private readonly TextBox _value = new TextBox();
        private readonly Button _set = new Button();
        private XmlDocument _project;
        private XmlNode _clipboard;
        private TxtResourceManager _rm;

        public BTGUI()
        {
            _tree.Dock = DockStyle.Fill;
            _tree.HideSelection = false;
            _tree.AfterSelect += (sender, e) => { if (e.Action != TreeViewAction.Unknown) ShowSelected(); };
            _value.Dock = DockStyle.Fill;
            _set.Dock = DockStyle.Right;
            _set.Click += (sender, e) => SetSelectedValue(_value.Text);
            Panel bottom = new Panel();
            bottom.Dock = DockStyle.Bottom;
            bottom.Height = _value.PreferredHeight;
            bottom.Controls.Add(_value);
            bottom.Controls.Add(_set);
            Controls.Add(_tree);
            Controls.Add(bottom);
            ChangeUILanguage(null, null);
        }

        public bool DebugMode { get; set; }

        /// <summary>
        /// The tree element or attribute node selected, null when none is.
        /// </summary>
        private XmlNode SelectedXmlNode
        {
            get { return _tree.SelectedNode == null ? null : (XmlNode)_tree.SelectedNode.Tag; }
        }

        /// <summary>
        /// Takes the theme and the texts; the files, folders and the other settings of the editor are
        /// not used by the stand-in.
        /// </summary>
        public void Init(BTThemeParser tp, TxtResourceManager rm, string btguiConfigPath, object context,
            string guiPath, string navigationPath, string appDataEvsFolder, string commonDataEvsFolder,
            string sharedDocFolder, string langCode, int startIndex, bool editable, string skinNameFormat,
            int logLevel, string staticDataFolder, object extension, List<string> localizationStrings)
        {
            ChangeUILanguage(langCode, rm);
            if (tp != null)
                tp.ApplyTheme(this);
        }

        public void InitProject(XmlDocument projectXml, bool redraw)
        {
            _clipboard = null;
            SetProjectXml(projectXml, redraw);
        }

        public void SetProjectXml(XmlDocument projectXml, bool redraw)
        {
            _project = projectXml;
            if (redraw)
                Fill(null);
        }

        /// <summary>
        /// Raises ProjectValidationCompleted before it returns, with a warning for each leaf whose
        /// value is empty.
        /// </summary>
        public void StartCheckProjectValidity(bool showResult)
        {
            ProjectValidity validity = new ProjectValidity();
            foreach (TreeNode node in AllNodes())
            {
                XmlNode xml = (XmlNode)node.Tag;
                if (IsLeaf(xml) && ValueOf(xml).Trim().Length == 0)
                {
                    ValidityItem item = new ValidityItem();
                    item.Severity = Severity.Warning;
                    item.Leaf = PathOf(xml);
                    item.ItemValidityDescription = string.Format(GetText("btgui.emptyValue", "{0} has no value"), item.Leaf);
                    validity.Add(item);
                }
            }

            if (ProjectValidationCompleted != null)
                ProjectValidationCompleted(this, validity);
        }

        public void ChangeUILanguage(string langCode, TxtResourceManager rm)
        {
            _rm = rm;
            _set.Text = GetText("btgui.set", "Set");
        }

        /// <summary>
        /// Ahead and Back move through the tree in reading order, Up to the parent, Down to the first
        /// child; at an end the selection stays.
        /// </summary>
        public void Navigate(Destination destination)
        {
            TreeNode selected = _tree.SelectedNode;
            if (selected == null)
                return;

            List<TreeNode> all = AllNodes();
            int index = all.IndexOf(selected);
            TreeNode target = null;
            switch (destination)
            {
                case Destination.Ahead:
                    target = index + 1 < all.Count ? all[index + 1] : null;
                    break;
                case Destination.Back:
                    target = index > 0 ? all[index - 1] : null;
                    break;
                case Destination.Up:
                    target = selected.Parent;
                    break;
                case Destination.Down:
                    target = selected.Nodes.Count > 0 ? selected.Nodes[0] : null;
                    break;
            }

            if (target != null)
                Select(target);
        }

        public void Copy()
        {
            if (SelectedXmlNode is XmlElement)
            {
                _clipboard = SelectedXmlNode.Clone();
                ShowSelected();
            }
        }

        /// <summary>
        /// Copies the selected element and removes it; the root element stays.
        /// </summary>
        public void Cut()
        {
            XmlNode selected = SelectedXmlNode;
            if (!(selected is XmlElement) || selected.ParentNode == _project)
                return;

            _clipboard = selected.Clone();
            XmlNode parent = selected.ParentNode;
            parent.RemoveChild(selected);
            Fill(parent);
            RaiseProjectModified(ModificationSource.Cut, parent);
        }

        /// <summary>
        /// Appends a copy of the element last copied or cut to the selected element.
        /// </summary>
        public void Paste()
        {
            XmlNode selected = SelectedXmlNode;
            if (_clipboard == null || !(selected is XmlElement))
                return;

            XmlNode pasted = selected.AppendChild(_project.ImportNode(_clipboard, true));
            Fill(pasted);
            RaiseProjectModified(ModificationSource.Paste, pasted);
        }

        public void UnInit()
        {
            _project = null;
            _clipboard = null;
            _tree.Nodes.Clear();
        }

        #region Private Methods

        /// <summary>
        /// Sets the value of the selected leaf (the Set button).
        /// </summary>
        private void SetSelectedValue(string value)
        {
            XmlNode selected = SelectedXmlNode;
            if (!IsLeaf(selected))
                return;

            if (selected is XmlAttribute)
                selected.Value = value;
            else
                selected.InnerText = value;
            _tree.SelectedNode.Text = LabelOf(selected);
            RaiseProjectModified(ModificationSource.ValueChanged, selected);
        }

        private void RaiseProjectModified(ModificationSource source, XmlNode node)
        {
            if (ProjectModified != null)
                ProjectModified(this, source, node, true, _project);
        }

        /// <summary>
        /// Rebuilds the tree from the document and selects the node of toSelect (else the root).
        /// </summary>
        private void Fill(XmlNode toSelect)
        {
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            if (_project != null && _project.DocumentElement != null)
                _tree.Nodes.Add(NodeOf(_project.DocumentElement));
            _tree.ExpandAll();
            _tree.EndUpdate();

            List<TreeNode> all = AllNodes();
            TreeNode target = all.Find(n => n.Tag == toSelect);
            Select(target ?? (all.Count > 0 ? all[0] : null));
        }

        private TreeNode NodeOf(XmlNode xml)
        {
            TreeNode node = new TreeNode(LabelOf(xml));
            node.Tag = xml;
            if (xml.Attributes != null)
            {
                foreach (XmlAttribute attribute in xml.Attributes)
                    node.Nodes.Add(NodeOf(attribute));
            }
            foreach (XmlNode child in xml.ChildNodes)
            {
                if (child is XmlElement)
                    node.Nodes.Add(NodeOf(child));
            }
            return node;
        }

        private void Select(TreeNode node)
        {
            _tree.SelectedNode = node;
            ShowSelected();
        }

        /// <summary>
        /// Shows the value of the selection and tells which commands can act on it.
        /// </summary>
        private void ShowSelected()
        {
            XmlNode selected = SelectedXmlNode;
            _value.Enabled = _set.Enabled = IsLeaf(selected);
            _value.Text = IsLeaf(selected) ? ValueOf(selected) : string.Empty;

            if (BTGUIButtonsStatusChanged == null)
                return;
            TreeNode node = _tree.SelectedNode;
            List<TreeNode> all = AllNodes();
            bool isElement = selected is XmlElement;
            BTGUIButtonsStatusChanged(this,
                node != null && all.IndexOf(node) > 0,
                node != null && all.IndexOf(node) < all.Count - 1,
                node != null && node.Parent != null,
                node != null && node.Nodes.Count > 0,
                isElement,
                isElement && selected.ParentNode != _project,
                isElement && _clipboard != null);
        }

        /// <summary>
        /// Every node of the tree in reading order.
        /// </summary>
        private List<TreeNode> AllNodes()
        {
            List<TreeNode> all = new List<TreeNode>();
            Stack<TreeNode> pending = new Stack<TreeNode>();
            for (int i = _tree.Nodes.Count - 1; i >= 0; i--)
                pending.Push(_tree.Nodes[i]);
            while (pending.Count > 0)
            {
                TreeNode node = pending.Pop();
                all.Add(node);
                for (int i = node.Nodes.Count - 1; i >= 0; i--)
                    pending.Push(node.Nodes[i]);
            }
            return all;
        }

        private static bool IsLeaf(XmlNode xml)
        {
            return xml is XmlAttribute || (xml is XmlElement && xml.SelectSingleNode("*") == null);
        }

        private static string ValueOf(XmlNode xml)
        {
            return xml is XmlAttribute ? xml.Value : xml.InnerText;
        }

        private static string LabelOf(XmlNode xml)
        {
            string name = xml is XmlAttribute ? "@" + xml.Name : xml.Name;
            return IsLeaf(xml) ? name + " = " + ValueOf(xml) : name;
        }

        /// <summary>
        /// Path of a node, e.g. /project/device/@name.
        /// </summary>
        private static string PathOf(XmlNode xml)
        {
            XmlAttribute attribute = xml as XmlAttribute;
            if (attribute != null)
                return PathOf(attribute.OwnerElement) + "/@" + attribute.Name;
            return xml.ParentNode is XmlElement ? PathOf(xml.ParentNode) + "/" + xml.Name : "/" + xml.Name;
        }

        private string GetText(string key, string defaultText)
        {
            string text = _rm != null ? _rm.GetString(key) : null;
            return text ?? defaultText;
        }

        #endregion
    }
}
