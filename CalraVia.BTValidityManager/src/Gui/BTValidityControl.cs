using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.BTValidityManager.Localization;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManager.Gui
{
    /// <summary>
    /// The list of the validity items of the project: one row per item, with its severity, its
    /// message and its leaf. A double click on a row hands on the item of that row.
    /// </summary>
    public class BTValidityControl : UserControl
    {
        private readonly ListView _list;
        private readonly ColumnHeader _severityColumn;
        private readonly ColumnHeader _descriptionColumn;
        private readonly ColumnHeader _leafColumn;

        private List<ValidityItem> _items = new List<ValidityItem>();

        internal event ValidityItemDoubleClickEventHandler ItemDoubleClick;

        public BTValidityControl()
        {
            _severityColumn = new ColumnHeader { Width = 90 };
            _descriptionColumn = new ColumnHeader { Width = 420 };
            _leafColumn = new ColumnHeader { Width = 260 };

            _list = new ListView();
            _list.Name = "validityList";
            _list.View = View.Details;
            _list.FullRowSelect = true;
            _list.MultiSelect = false;
            _list.HideSelection = false;
            _list.Dock = DockStyle.Fill;
            _list.Columns.AddRange(new ColumnHeader[] { _severityColumn, _descriptionColumn, _leafColumn });
            _list.DoubleClick += new EventHandler(List_DoubleClick);

            Name = "BTValidityGUI";
            Dock = DockStyle.Fill;
            Tag = "standardForm/tableLayoutPanel";
            Controls.Add(_list);

            RefreshTexts();
        }

        /// <summary>
        /// Shows the items in place of the previous ones.
        /// </summary>
        internal void ShowItems(List<ValidityItem> items)
        {
            _items = items;
            FillList();
        }

        /// <summary>
        /// Labels the columns and the severities with the texts of the current language.
        /// </summary>
        internal void RefreshTexts()
        {
            _severityColumn.Text = Localize.GetString("column.Severity");
            _descriptionColumn.Text = Localize.GetString("column.Description");
            _leafColumn.Text = Localize.GetString("column.Leaf");
            FillList();
        }

        private void FillList()
        {
            _list.BeginUpdate();
            _list.Items.Clear();
            foreach (ValidityItem item in _items)
            {
                ListViewItem row = new ListViewItem(GetSeverityText(item.Severity));
                row.SubItems.Add(item.ItemValidityDescription);
                row.SubItems.Add(item.Leaf);
                row.Tag = item;
                _list.Items.Add(row);
            }
            _list.EndUpdate();
        }

        private static string GetSeverityText(Severity severity)
        {
            // Each severity has two names of one value; the key uses the first one.
            switch (severity)
            {
                case Severity.Warning: return Localize.GetString("severity.Warning");
                case Severity.Error: return Localize.GetString("severity.Error");
                case Severity.Blocking: return Localize.GetString("severity.Blocking");
                default: return Localize.GetString("severity.None");
            }
        }

        private void List_DoubleClick(object sender, EventArgs e)
        {
            // The first click of the double click selects the row under the pointer.
            if (_list.SelectedItems.Count == 0 || ItemDoubleClick == null)
                return;

            ItemDoubleClick((ValidityItem)_list.SelectedItems[0].Tag);
        }
    }
}
