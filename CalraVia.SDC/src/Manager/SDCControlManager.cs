/*
 * Builds the content area of an SDCControl one step at a time. It holds the control's outer layout
 * panel and its inner control area, and owns one split container that is reused whenever a step's
 * layout contains a splitter column. AddControlStepToLayout clears the control area and refills it
 * column by column from the step's layout, taking each column's control from the
 * SDCComponentManager. The other members adjust the grid, or place NavigationManager's navigation
 * control in the outer panel.
 */
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC.Manager
{
    internal class SDCControlManager
    {

        /// <summary>
        /// Outer grid of the SDCControl; it holds the control area and, at column 0 row 1, the
        /// navigation control.
        /// </summary>
        private TableLayoutPanel _sdcLayoutPanel;
        private TableLayoutPanel _controlArea;
        private SDCControl _sdc;
        internal SDCControl Sdc
        {
            get { return _sdc; }
        }


        /// <summary>
        /// Single split container shared by every step. It is created once, and its panels are
        /// emptied before each rebuild.
        /// </summary>
        private SplitContainer _theSplitContainer;

        internal SDCControlManager(SDCControl sdc)
        {
            // All three references are required; a control without both layout panels is rejected.
            if (sdc == null || sdc.sdcLayoutPanel == null || sdc.controlArea == null)
            {
                throw new BTException(Localize.GetString("err.internalError"));
            }
            
            _controlArea = sdc.controlArea;
            _sdcLayoutPanel = sdc.sdcLayoutPanel;
            _sdc = sdc;
            
            InitSplitContainer();
        }

        private void InitSplitContainer()
        {
            _theSplitContainer = new SplitContainer();
            _theSplitContainer.TabStop = false;
            _theSplitContainer.Dock = DockStyle.Fill;
            _theSplitContainer.Margin = new Padding(3);
        }

        internal void SetControlAreaRowSpan(int rowSpan)
        {
            _sdcLayoutPanel.SetRowSpan(_controlArea, rowSpan);
        }



        internal void ClearColumnsStyle()
        {
            _controlArea.ColumnStyles.Clear();
        }

        internal void SetColumnCount(int columnNumber)
        {
            _controlArea.ColumnCount = columnNumber;
        }


        internal void AddColumnStyle(ColumnStyle columnStyle)
        {
            _controlArea.ColumnStyles.Add(columnStyle);
        }

        internal void AddColumnStyle(SizeType sizeType, float width)
        {
            AddColumnStyle(new ColumnStyle(sizeType, width));
        }

        internal void AddControl(Control ctrl, int column, int row)
        {
            _controlArea.Controls.Add(ctrl, column, row);
        }

        /// <summary>
        /// Without a row argument the control goes into row 0, as split containers do.
        /// </summary>
        internal void AddControl(Control ctrl, int column)
        {
            _controlArea.Controls.Add(ctrl, column, 0);
        }



        internal void AddSplitContainer(SplitContainer c, int column)
        {
            _controlArea.Controls.Add(c, column, 0);
        }

        internal void RemoveSplitContainer(SplitContainer c)
        {
            _controlArea.Controls.Remove(c);
        }

        internal void ClearControls()
        {
            _controlArea.Controls.Clear();
        }


        internal int GetControlAreaWidth()
        {
            return _controlArea.Width;
        }

        internal void AddNavigationControl(UserControl navigationElement)
        {
            _sdcLayoutPanel.Controls.Add(navigationElement, 0, 1);
        }


        /// <summary>
        /// Rebuilds the control area for step s between SuspendLayout and ResumeLayout, so the
        /// panel is laid out once at the end. Old split-panel contents, controls and column styles
        /// are removed first, so no control from the previous step remains.
        /// </summary>
        internal void AddControlStepToLayout(Step s, SDCComponentManager componentManager)
        {
            // Tab order follows column order and counts only controls actually added. For example,
            // columns [plain, splitter, plain] give 0 to the first column, 1 and 2 to the two
            // split panels, and 3 to the last column.
            int tabId = 0;
            _sdc.SuspendLayout();
            SDCUtility.RemoveSplitControlControls(_theSplitContainer);
            ClearControls();
            UserControl ctrl = null;

            ClearColumnsStyle();

            int numberOfColumns = s.Layout.GetNumberOfColumns();
            SetColumnCount(numberOfColumns);

            for (int i = 0; i < numberOfColumns; i++)
            {
                Model.Column c = s.Layout.GetColumnByPosition(i);
                // Percentage widths become Percent column styles; any other width type becomes an
                // absolute width.
                AddColumnStyle(c.WType == WidthType.Percentuage ? SizeType.Percent : SizeType.Absolute, c.Width);

                // A splitter column gets the shared split container, with Panel1's component ahead
                // of Panel2's in tab order.
                if (c is Model.SplitterColumn)
                {
                    var splitterColumn = c as Model.SplitterColumn;

                    AddSplitContainer(_theSplitContainer, i);


                    ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(splitterColumn.Panel1Id)).TheControl;
                    // A component without a control leaves its panel empty and uses no tab index.
                    if (ctrl != null)
                    {
                        ctrl.Dock = DockStyle.Fill;
                        ctrl.TabIndex = tabId++;
                        _theSplitContainer.Panel1.Controls.Add(ctrl);
                    }
                    ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(splitterColumn.Panel2Id)).TheControl;
                    if (ctrl != null)
                    {
                        ctrl.Dock = DockStyle.Fill;
                        ctrl.TabIndex = tabId++;
                        _theSplitContainer.Panel2.Controls.Add(ctrl);
                    }

                    // Sized against the control area's current width, after both panels have been
                    // filled.
                    SDCUtility.FormatSplitContainer(_theSplitContainer, splitterColumn, GetControlAreaWidth());


                }
                else
                {
                    ctrl = componentManager.GetComponent(s.GetSDCComponentIdFromColumnId(c.Id)).TheControl;

                    if (ctrl != null)
                    {
                        ctrl.Dock = DockStyle.Fill;
                        ctrl.TabIndex = tabId++;
                        AddControl(ctrl, i);
                    }
                }
            }



            _sdc.ResumeLayout();



        }

        /// <summary>
        /// Makes the control area span two rows of the outer grid, which includes row 1, where
        /// AddNavigationControl places the navigation control.
        /// </summary>
        internal void SetSingleStepLayout()
        {
            SetControlAreaRowSpan(2);
        }


        /// <summary>
        /// Disposing the SDCControl also disposes the controls it contains, including the shared
        /// split container if it is attached; a detached one is disposed on its own.
        /// </summary>
        internal void Dispose()
        {
            if (_sdc != null)
            {
                _sdc.Dispose();
                _sdc = null;
            }
            if (_theSplitContainer != null)
            {
                _theSplitContainer.Dispose();
                _theSplitContainer = null;
            }
        }

        /// <summary>
        /// Tab and wizard layouts are placed the same way; the style only changes which control
        /// NavigationControl returns.
        /// </summary>
        internal void SetTabLayout(NavigationManager navigationManager)
        {
            AddNavigationControl(navigationManager.NavigationControl);
        }

        internal void SetWizardLayout(NavigationManager navigationManager)
        {
            AddNavigationControl(navigationManager.NavigationControl);
        }
    }
}
