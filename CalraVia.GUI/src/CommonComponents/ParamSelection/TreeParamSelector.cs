using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.ParamSelection
{
    /// <summary>
    /// Dialog with a tree of check boxes over a tree of items: each box shows whether its item is
    /// ticked (an item never set counts as ticked). OK writes the boxes back into the items.
    /// </summary>
    public class TreeParamSelector : Form
    {
        private readonly TreeView _tree;
        private List<GenericTreeItem> _items = new List<GenericTreeItem>();

        public TreeParamSelector(string language, bool textID)
        {
            BTResourceManager resources = (BTResourceManager)LanguageManager.InitLanguage("GUI.Resources", "GUI.strings." + language, language);
            resources.TextID = textID;

            _tree = new TreeView { Name = "paramTree", CheckBoxes = true, Dock = DockStyle.Fill };
            Button okButton = new Button { Text = resources.GetString("ok"), DialogResult = DialogResult.OK };
            Button cancelButton = new Button { Text = resources.GetString("cancel"), DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            buttons.Controls.Add(cancelButton);
            buttons.Controls.Add(okButton);
            Controls.Add(_tree);
            Controls.Add(buttons);

            Text = resources.GetString("treeParamSelector.title");
            Tag = "standardForm";
            ClientSize = new Size(400, 480);
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            AcceptButton = okButton;
            CancelButton = cancelButton;
        }

        public BTThemeParser Theme { get; set; }

        /// <summary>
        /// Culture of the dialog: a right-to-left language lays it out from the right.
        /// </summary>
        public CultureInfo UICulture { get; set; }

        /// <summary>
        /// Shows the items, each with its box.
        /// </summary>
        public void SetData(List<GenericTreeItem> items)
        {
            _items = items;
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            AddNodes(_tree.Nodes, items);
            _tree.ExpandAll();
            _tree.EndUpdate();
        }

        /// <summary>
        /// The items, with the ticks of the boxes.
        /// </summary>
        public List<GenericTreeItem> GetData()
        {
            ReadNodes(_tree.Nodes);
            return _items;
        }

        protected override void OnLoad(EventArgs e)
        {
            if (UICulture != null)
                RightToLeft = UICulture.TextInfo.IsRightToLeft ? RightToLeft.Yes : RightToLeft.No;
            if (Theme != null)
                Theme.ApplyTheme(this);

            base.OnLoad(e);
        }

        private static void AddNodes(TreeNodeCollection nodes, List<GenericTreeItem> items)
        {
            foreach (GenericTreeItem item in items)
            {
                TreeNode node = nodes.Add(item.Desc);
                node.Tag = item;
                node.Checked = item.IsChecked ?? true;
                AddNodes(node.Nodes, item.Children);
            }
        }

        private static void ReadNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                ((GenericTreeItem)node.Tag).IsChecked = node.Checked;
                ReadNodes(node.Nodes);
            }
        }
    }
}
