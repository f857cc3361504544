/*
 * Shows a grid node as a panel of tabs, one DataGridView per tab page, with row and page buttons
 * above and a help label below. Draw builds the tabs from the node, or only rewrites cell values
 * when the tabs already match it; the shared _drawing flag keeps those programmatic writes from
 * counting as user edits. A typed value, a picked list item or a value applied by a plugin editor
 * all go through SetCellValue, which runs the formal check, stores the value, raises
 * PropertyModified and saves. Row and page changes save, report the new count and redraw, while
 * _status keeps the selected page across redraws.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using CalraVia.GUI.Plugins.Common;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// The tabbed grid of a grid node: one tab for each tab page of the node, holding a grid with
    /// a row for each of its rows and a column for each column of the entity model. Rows and
    /// pages are added and removed as the node's Editing allows; every change is checked, runs the
    /// events of the cell and is handed on to be saved.
    /// </summary>
    internal class DynamicNodeGridManager : IGalviVexControl
    {
        #region Events

        /// <summary>
        /// Raised by Save with the node after every change; it is the first of the three
        /// notifications Save sends.
        /// </summary>
        internal event SaveDynamicNode SaveDynamicNode;

        /// <summary>
        /// Raised with the node id, its entity count and true after a row is added or removed or a
        /// page is removed, but not after a page is added.
        /// </summary>
        internal event DynamicNodeCountChangedEventHandlerInternal DynamicNodeCountChanged;

        /// <summary>
        /// Raised last in Save, after the node is saved and the project is marked modified.
        /// </summary>
        internal event ValidationRequired_Internal ValidationRequired;

        internal event EventHandler ProjectModified;

        /// <summary>
        /// Raised only by AddRow, with the new row, before the node is saved.
        /// </summary>
        internal event PropertyAddedCallback PropertyAdded;

        /// <summary>
        /// Raised with the cell after its value, validity and Modified flag are set, and before
        /// Save.
        /// </summary>
        internal event PropertyModifiedCallback PropertyModified;

        /// <summary>
        /// Given the cell and the candidate value, it returns a ValidityItem through out; the value
        /// is stored whatever item comes back, and the item is only recorded in FormalValidity.
        /// </summary>
        internal event FormalCheckRequiredEventHandler FormalCheckRequired;

        /// <summary>
        /// Log and LogException raise these only when a handler is attached; otherwise the message
        /// is dropped.
        /// </summary>
        internal event LogRequiredEventHandler LogRequired;

        internal event LogExceptionRequiredEventHandler LogExceptionRequired;

        #endregion

        #region Constructors

        /// <summary>
        /// The images of the file are not shown in the tabbed grid; showHelp shows the comment of
        /// the current column under the grid. The tabs keep their order (canReorderTabs is not
        /// offered).
        /// </summary>
        internal DynamicNodeGridManager(PGImagesContainer imgContainer, bool showHelp, bool canReorderTabs)
        {
            _tabs = new TabControl { Dock = DockStyle.Fill };
            // Fires both for user clicks and for the selection moves that Draw causes; TabSelected
            // tells them apart by _drawing.
            _tabs.SelectedIndexChanged += (sender, e) => TabSelected();
            _help = new Label { Dock = DockStyle.Bottom, Height = 40, Visible = showHelp, BorderStyle = BorderStyle.FixedSingle };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
            // The buttons start hidden; TabSelected sets their visibility from the node's Editing
            // once a node is drawn.
            _addRow = AddButton(buttons, AddRow);
            _removeRow = AddButton(buttons, RemoveRow);
            _addPage = AddButton(buttons, AddPage);
            _removePage = AddButton(buttons, RemovePage);
            // Needs the buttons to exist, so it must come after the AddButton calls.
            SetButtonTexts();
            _panel = new Panel { Visible = false };
            // The fill control is added first because WinForms docks the last-added controls
            // first, so the buttons take the top edge, the help label the bottom, and the tabs
            // what remains.
            _panel.Controls.Add(_tabs);
            _panel.Controls.Add(_help);
            _panel.Controls.Add(buttons);
        }

        #endregion

        #region Internal Methods

        public bool GetInvokeRequired()
        {
            return _panel.InvokeRequired;
        }

        public Control GetControl()
        {
            return _panel;
        }

        internal void SetVisibility(bool visible)
        {
            _panel.Visible = visible;
        }

        /// <summary>
        /// Shows the tab of the page.
        /// </summary>
        internal void SetTabPageSelected(PMTabPage page)
        {
            // Remembered before the tab is looked up, so a page that has no tab yet is still
            // selected when Draw builds it.
            _status.SelectedTab = page;
            // Tabs are matched by page Id rather than by reference, so a page object with the same
            // Id still finds its tab.
            TabPage tab = _tabs.TabPages.Cast<TabPage>().FirstOrDefault(t => ((PMTabPage)t.Tag).Id == page.Id);
            if (tab != null)
                _tabs.SelectedTab = tab;
        }

        /// <summary>
        /// The next Draw starts on the first tab.
        /// </summary>
        internal void ResetSelectedTabPage()
        {
            _status.Reset();
        }

        /// <summary>
        /// Builds the tabs of the node, on the tab last selected.
        /// </summary>
        internal void Draw(DynamicNode node)
        {
            // Checked before _node is replaced, because IsDrawn compares the node with the one
            // last drawn.
            bool drawn = IsDrawn(node);
            _node = node;
            // While set, Grid_CellValueChanged ignores the values written here and TabSelected
            // does not store the selection changes caused by removing and adding tabs; finally
            // clears it even if building throws.
            _drawing = true;
            try
            {
                // The tabs already show these rows: the grids stay, as one of them may be in an
                // edit (Mono's TabControl ends the program on a page disposed under the focus),
                // and show the values again.
                if (drawn)
                {
                    foreach (TabPage tab in _tabs.TabPages)
                        ShowRows((DataGridView)tab.Controls[0]);
                }
                else
                {
                    // Disposing a TabPage takes it out of the collection, so index 0 is always the
                    // next tab until none are left.
                    while (_tabs.TabPages.Count > 0)
                        _tabs.TabPages[0].Dispose();
                    // TagCom is used as a text key; without one the help stays empty until a cell
                    // is entered.
                    _help.Text = node.EntityModel.TagCom == null ? string.Empty : Localize.GetString(node.EntityModel.TagCom);
                    // Pages are ordered by Order, the same ordering IsDrawn uses, so tab i matches
                    // page i.
                    foreach (PMTabPage page in node.TabPages.OrderBy(p => p.Order))
                    {
                        TabPage tab = new TabPage(page.Name) { Tag = page };
                        tab.Controls.Add(CreateGrid(page));
                        _tabs.TabPages.Add(tab);
                    }
                }
            }
            finally
            {
                _drawing = false;
            }
            // Reselects the remembered page; with nothing remembered, the TabControl keeps its own
            // selection.
            if (_status.SelectedTab != null)
                SetTabPageSelected(_status.SelectedTab);
            // Called directly because SelectedIndexChanged does not fire when the selected index
            // stays the same, and the buttons must still follow the node's Editing and limits.
            TabSelected();
        }

        /// <summary>
        /// True when the tabs show the pages of the node with their rows, as editable as the node is.
        /// </summary>
        private bool IsDrawn(DynamicNode node)
        {
            List<PMTabPage> pages = node.TabPages.OrderBy(p => p.Order).ToList();
            // The count check is needed because Zip stops at the shorter sequence, so an extra
            // page would otherwise go unnoticed. Each pair must match by page reference, read-only
            // state and row tags in order; after AddRow, for example, the page has one more row
            // than the grid, so SequenceEqual fails and Draw rebuilds.
            return node == _node && _tabs.TabPages.Count == pages.Count && _tabs.TabPages.Cast<TabPage>().Zip(pages, (tab, page) =>
            {
                DataGridView grid = (DataGridView)tab.Controls[0];
                return tab.Tag == page && grid.ReadOnly == !node.Enabled && grid.Rows.Cast<DataGridViewRow>().Select(row => row.Tag).SequenceEqual(node.GetRows(page));
            }).All(same => same);
        }

        internal void ChangeLanguage()
        {
            SetButtonTexts();
            // the texts of the tabs and columns change: the tabs are built again
            DynamicNode node = _node;
            // Clearing _node makes IsDrawn false, forcing a full rebuild with the new texts
            // instead of a value refresh.
            _node = null;
            if (node != null)
                Draw(node);
        }

        internal void Dispose()
        {
            // Disposing the panel also disposes its child controls: the tabs with their grids, the
            // help label and the buttons.
            _panel.Dispose();
        }

        #endregion

        #region Grid

        private DataGridView CreateGrid(PMTabPage page)
        {
            // ReadOnly follows node.Enabled, and IsDrawn compares the two, so a change in Enabled
            // leads to a rebuild.
            DataGridView grid = new DataGridView
            {
                Dock = DockStyle.Fill,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                RowHeadersVisible = false,
                MultiSelect = false,
                ReadOnly = !_node.Enabled
            };
            // Each column's Name is its model's ColumnKey, which GetCell uses to find the cell
            // entity of a column.
            foreach (GridCellEntityModel column in _node.EntityModel.ColumnList.OrderBy(c => c.Order))
                grid.Columns.Add(CreateColumn(column));
            foreach (GridEntity row in _node.GetRows(page))
                grid.Rows[grid.Rows.Add()].Tag = row;
            ShowRows(grid);

            grid.CurrentCellDirtyStateChanged += (sender, e) =>
            {
                // A combo cell commits as soon as an item is picked, so CellValueChanged fires
                // without leaving the cell; text cells commit when editing ends.
                if (grid.IsCurrentCellDirty && grid.CurrentCell is DataGridViewComboBoxCell)
                    grid.CommitEdit(DataGridViewDataErrorContexts.Commit);
            };
            grid.CellValueChanged += Grid_CellValueChanged;
            grid.CellContentClick += Grid_CellContentClick;
            grid.CellEnter += (sender, e) => _help.Text = GetCell(grid, e.ColumnIndex, e.RowIndex).GetComment();
            // Display and parse errors of cells, such as a combo value that is not among its
            // items, are swallowed instead of thrown.
            grid.DataError += (sender, e) => e.ThrowException = false;
            return grid;
        }

        /// <summary>
        /// Lists are picked, plugins edited by the cell's button, the rest typed.
        /// </summary>
        private static DataGridViewColumn CreateColumn(GridCellEntityModel model)
        {
            DataGridViewColumn column;
            if (model.Type == ModelEntityType.List || model.Type == ModelEntityType.NumericList || model.Type == ModelEntityType.TagList)
            {
                DataGridViewComboBoxColumn combo = new DataGridViewComboBoxColumn();
                // The combo holds item texts only; ShowRows maps stored values to texts, and
                // Grid_CellValueChanged maps them back.
                combo.Items.AddRange(model.List.Select(item => (object)item.Text).ToArray());
                column = combo;
            }
            else if (model.Type == ModelEntityType.Plugin)
            {
                column = new DataGridViewButtonColumn();
            }
            else
            {
                column = new DataGridViewTextBoxColumn();
            }
            column.Name = model.ColumnKey;
            column.HeaderText = model.GetDescription();
            column.ToolTipText = model.GetComment();
            column.ReadOnly = model.ReadOnly;
            switch (model.WidthType)
            {
                case ColumnWidthType.Fixed:
                    column.Width = model.ColumnWidth;
                    break;
                case ColumnWidthType.Percentuage:
                    column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                    // Fill columns share the free width by weight, and FillWeight must be
                    // positive; for example, ColumnWidth 0 or -5 gives weight 1.
                    column.FillWeight = Math.Max(1, model.ColumnWidth);
                    break;
                default:
                    // Any other width type sizes the column to fit its cells.
                    column.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
                    break;
            }
            return column;
        }

        /// <summary>
        /// Puts the values of the cells in the grid, coloured by their status.
        /// </summary>
        private void ShowRows(DataGridView grid)
        {
            // The previous flag is restored rather than cleared, so a call made inside Draw leaves
            // _drawing set for the rest of Draw.
            bool drawing = _drawing;
            _drawing = true;
            foreach (DataGridViewRow gridRow in grid.Rows)
            {
                foreach (DataGridViewCell gridCell in gridRow.Cells)
                {
                    GridCellEntity cell = GetCell(grid, gridCell.ColumnIndex, gridRow.Index);
                    // A value found in the cell's list shows that item's text, so value 2 with
                    // item (2, "High") shows High; a value not in the list is shown as it is.
                    ListItem item = cell.List.Find(i => i.Value == cell.Value);
                    gridCell.Value = item != null ? item.Text : cell.Value;
                    // Error cells are tinted red and warning cells yellow; any other status has no
                    // background colour.
                    gridCell.Style.BackColor = cell.ParameterStatus == EntityStatus.Error ? Color.MistyRose :
                        cell.ParameterStatus == EntityStatus.Warning ? Color.LightYellow : Color.Empty;
                }
            }
            _drawing = drawing;
        }

        private static GridCellEntity GetCell(DataGridView grid, int columnIndex, int rowIndex)
        {
            // The row's GridEntity comes from its Tag, and the cell is found by the column's Name.
            return ((GridEntity)grid.Rows[rowIndex].Tag).GetEntityByColumnKey(grid.Columns[columnIndex].Name);
        }

        private void Grid_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            // Skips the values written during drawing and any change with row index -1, the header
            // row.
            if (_drawing || e.RowIndex < 0)
                return;
            DataGridView grid = (DataGridView)sender;
            GridCellEntity cell = GetCell(grid, e.ColumnIndex, e.RowIndex);
            // A null cell value becomes an empty string.
            string text = Convert.ToString(grid[e.ColumnIndex, e.RowIndex].Value);
            // This reverses ShowRows: a text matching a list item stores that item's value, and
            // any other text is stored as typed.
            ListItem item = cell.List.Find(i => i.Text == text);
            SetCellValue(grid, cell, item != null ? item.Value : text);
        }

        /// <summary>
        /// The button of a plugin cell: the editor shows the value and, on Apply, gives the new one.
        /// </summary>
        private void Grid_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView grid = (DataGridView)sender;
            // Plugins open only for real rows of button columns, and only while the node is
            // enabled.
            if (e.RowIndex < 0 || !(grid.Columns[e.ColumnIndex] is DataGridViewButtonColumn) || !_node.Enabled)
                return;
            try
            {
                GridCellEntity cell = GetCell(grid, e.ColumnIndex, e.RowIndex);
                // The cell gets its model's plugin, which is loaded with the current value before
                // Show; only an Apply response writes a value back, and any other response leaves
                // the cell unchanged.
                cell.Plugin = cell.Model.Plugin;
                PluginManager.SetPluginValue(cell);
                cell.Plugin.Show();
                if (cell.Plugin.GetResponse() == Response.Apply)
                    SetCellValue(grid, cell, PluginManager.GetPluginValue(cell));
            }
            catch (Exception ex)
            {
                LogException("[DynamicNodeGridManager][CellContentClick]", ex);
            }
        }

        /// <summary>
        /// Checks the value, stores it, runs the events of the cell and saves the node.
        /// </summary>
        private void SetCellValue(DataGridView grid, GridCellEntity cell, string value)
        {
            try
            {
                // Without a FormalCheckRequired handler, item stays null and the cell's
                // FormalValidity is cleared.
                ValidityItem item = null;
                if (FormalCheckRequired != null)
                    FormalCheckRequired(cell, value, out item, true);
                cell.Value = value;
                cell.FormalValidity = item;
                cell.Modified = true;
                if (PropertyModified != null)
                    PropertyModified(cell);
                Save();
            }
            catch (Exception ex)
            {
                LogException("[DynamicNodeGridManager][SetCellValue]", ex);
            }
            // Runs even after a failure, so the grid shows the model's current values and status
            // colours again.
            ShowRows(grid);
        }

        #endregion

        #region Rows and pages

        private void AddRow()
        {
            // The row goes to the selected page and is announced before the node is saved, counted
            // and redrawn.
            GridEntity row = _node.AddRow(SelectedPage(), null);
            if (PropertyAdded != null)
                PropertyAdded(row);
            SaveAndCount();
        }

        private void RemoveRow()
        {
            DataGridView grid = (DataGridView)_tabs.SelectedTab.Controls[0];
            // Does nothing when the grid has no current row.
            if (grid.CurrentRow == null)
                return;
            _node.RemoveRow((GridEntity)grid.CurrentRow.Tag);
            SaveAndCount();
        }

        private void AddPage()
        {
            // The new page becomes the remembered selection, so the redraw opens on it; no count
            // event is raised here.
            _status.SelectedTab = _node.AddTabPage(null);
            Save();
            Draw(_node);
        }

        private void RemovePage()
        {
            _node.RemoveTabPage(SelectedPage());
            // The removed page must no longer be remembered, so the selection is reset before the
            // redraw.
            _status.Reset();
            SaveAndCount();
        }

        private void SaveAndCount()
        {
            Save();
            if (DynamicNodeCountChanged != null)
                DynamicNodeCountChanged(_node.NodeId, _node.GetNumberOfEntities(), true);
            // Draw rebuilds only the tabs whose rows or pages no longer match the node.
            Draw(_node);
        }

        private void Save()
        {
            // The log entry is written before any handler runs, so it appears even when saving
            // throws.
            Log(string.Format("[DynamicNodeGridManager] node {0} saved", _node.NodeId));
            if (SaveDynamicNode != null)
                SaveDynamicNode(_node);
            if (ProjectModified != null)
                ProjectModified(this, EventArgs.Empty);
            if (ValidationRequired != null)
                ValidationRequired();
        }

        private PMTabPage SelectedPage()
        {
            // Null when the node has no pages, and so no tabs.
            return _tabs.SelectedTab == null ? null : (PMTabPage)_tabs.SelectedTab.Tag;
        }

        /// <summary>
        /// Remembers the tab the user selected and enables the buttons that apply to it.
        /// </summary>
        private void TabSelected()
        {
            PMTabPage page = SelectedPage();
            // Selection changes made while Draw removes and adds tabs are not remembered.
            if (!_drawing && page != null)
                _status.SelectedTab = page;
            // AddOrRemoveItem decides whether the row buttons are shown, and a non-null
            // Editing.TabPages decides the page buttons; whether each button is enabled depends on
            // the node's Can methods for the selected page.
            bool rows = _node != null && _node.Editing.AddOrRemoveItem;
            bool pages = _node != null && _node.Editing.TabPages != null;
            _addRow.Visible = _removeRow.Visible = rows;
            _addPage.Visible = _removePage.Visible = pages;
            _addRow.Enabled = rows && page != null && _node.CanAddRow(page);
            _removeRow.Enabled = rows && page != null && _node.CanRemoveRow(page);
            _addPage.Enabled = pages && _node.CanAddTabPage();
            _removePage.Enabled = pages && page != null && _node.CanRemoveTabPage();
        }

        private Button AddButton(FlowLayoutPanel buttons, Action action)
        {
            // Hidden until TabSelected finds that the node allows the action.
            Button button = new Button { AutoSize = true, Visible = false };
            button.Click += (sender, e) =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    // The log source names the action, for example
                    // [DynamicNodeGridManager][AddRow].
                    LogException("[DynamicNodeGridManager][" + action.Method.Name + "]", ex);
                }
            };
            buttons.Controls.Add(button);
            return button;
        }

        private void SetButtonTexts()
        {
            _addRow.Text = Localize.GetString("GalviVex.AddRow");
            _removeRow.Text = Localize.GetString("GalviVex.RemoveRow");
            _addPage.Text = Localize.GetString("GalviVex.AddPage");
            _removePage.Text = Localize.GetString("GalviVex.RemovePage");
        }

        #endregion

        #region Log

        private void Log(string message)
        {
            if (LogRequired != null)
                LogRequired(this, message);
        }

        private void LogException(string sourceDescription, Exception ex)
        {
            if (LogExceptionRequired != null)
                LogExceptionRequired(this, sourceDescription, ex);
        }

        #endregion

        #region Private Fields

        private readonly Panel _panel;

        private readonly TabControl _tabs;

        private readonly Label _help;

        private readonly Button _addRow;

        private readonly Button _removeRow;

        private readonly Button _addPage;

        private readonly Button _removePage;

        /// <summary>
        /// Keeps the page to reselect across redraws.
        /// </summary>
        private readonly GridStatusInformation _status = new GridStatusInformation();

        /// <summary>
        /// The node last drawn; it is null before the first Draw and while ChangeLanguage rebuilds.
        /// </summary>
        private DynamicNode _node;

        /// <summary>
        /// Set while values or tabs are being written by the code rather than by the user.
        /// </summary>
        private bool _drawing;

        #endregion
    }
}
