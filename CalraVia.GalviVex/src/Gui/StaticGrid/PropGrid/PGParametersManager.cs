using System.Collections.Generic;
using CalraVia.GalviVex.Model;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
    /// <summary>
    /// The button of a property was pressed; parameterId is the id of its parameter.
    /// </summary>
    internal delegate void PropertyButtonClicked_EventHandler(PropertyButtonClickedEventArgs e, string parameterId);

    /// <summary>
    /// A list property needs its texts.
    /// </summary>
    internal delegate void DisplayValuesNeeded_EventHandler(DisplayedValuesNeededEventArgs e);

    /// <summary>
    /// The property grid of the component: a row for every category and parameter of the file,
    /// bound to the model; the rows of the node shown are visible, the others hidden.
    /// </summary>
    internal class PGParametersManager : PropertyGrid
    {
        private const string THEME_KEY = "galvivex/propertyGrid";

        private readonly List<GridRow> _gridRows = new List<GridRow>();
        private string _nodeId;

        internal event PropertyButtonClicked_EventHandler PropertyButtonIsClicked;

        internal event DisplayValuesNeeded_EventHandler DisplayValuesNeeded;

        /// <summary>
        /// applyStyle gives the grid to the theme; showHelp shows the comments.
        /// </summary>
        internal PGParametersManager(bool applyStyle, bool showHelp)
        {
            if (applyStyle)
                Tag = THEME_KEY;
            CommentsVisible = showHelp;
        }

        #region Rows

        internal void AddCategoryProperty(PropertyEnumerator propEnum, Category category)
        {
            _gridRows.Add(new GridRow(propEnum, category, category.NodeId));
        }

        internal void AddParameterProperty(PropertyEnumerator propEnum, Parameter parameter, string nodeId)
        {
            _gridRows.Add(new GridRow(propEnum, parameter, nodeId));
        }

        /// <summary>
        /// The row of a parameter, null when none.
        /// </summary>
        internal PropertyEnumerator GetPropertyEnum(string parameterId)
        {
            GridRow row = _gridRows.Find(r => r.Entity is Parameter && r.Entity.Id == parameterId);
            return row == null ? null : row.PropEnum;
        }

        /// <summary>
        /// The id of the parameter of a grid property id (as text); null when none.
        /// </summary>
        internal string GetIdParameter(string gridPropertyId)
        {
            GridRow row = _gridRows.Find(r => r.Entity is Parameter && r.PropEnum.Property.Id.ToString() == gridPropertyId);
            return row == null ? null : row.Entity.Id;
        }

        /// <summary>
        /// Shows the rows of the node.
        /// </summary>
        internal void ShowNode(string nodeId)
        {
            _nodeId = nodeId;
            UpdateRows();
        }

        /// <summary>
        /// Texts, visibility, state and values of the rows from the model.
        /// </summary>
        internal void UpdateRows()
        {
            _gridRows.ForEach(row =>
            {
                row.PropEnum.Property.Text = row.Entity.GetDescription();
                row.PropEnum.Property.Comment = row.Entity.GetComment();
                row.PropEnum.Property.Visible = row.NodeId == _nodeId && row.Entity.Visible;
                row.PropEnum.Property.Enabled = row.Entity.Enabled && !row.Entity.ReadOnly;
            });
            RefreshValues();
        }

        #endregion

        /// <summary>
        /// Clears the marks (bold labels) of the parameters.
        /// </summary>
        internal void ResetTags()
        {
            _gridRows.FindAll(row => row.Entity is Parameter).ForEach(row => row.PropEnum.Property.Bold = false);
        }

        internal void SetCommentVisibility(bool visible)
        {
            CommentsVisible = visible;
        }

        internal void ReleaseInstance()
        {
            _gridRows.Clear();
            Clear();
        }

        internal void SetFocusOnProperty(string parameterId)
        {
            PropertyEnumerator propEnum = GetPropertyEnum(parameterId);
            if (propEnum != null)
                SelectProperty(propEnum);
        }

        internal void SetCategoryText(string catId, string text)
        {
            GridRow row = _gridRows.Find(r => r.Entity is Category && r.Entity.Id == catId);
            if (row != null)
                row.PropEnum.Property.Text = text;
        }

        internal void SetPropertyFontBold(int idProperty, bool bold)
        {
            PropertyEnumerator propEnum = FindProperty(idProperty);
            if (propEnum != null)
                propEnum.Property.Bold = bold;
        }

        /// <summary>
        /// After the handlers ran (events may have changed other parameters) the rows follow the model.
        /// </summary>
        protected override void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            UpdateRows();
        }

        protected override void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
        {
            if (PropertyButtonIsClicked != null)
                PropertyButtonIsClicked(e, GetIdParameter(e.PropertyEnum.Property.Id.ToString()));
            UpdateRows();
        }

        protected override void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
            if (DisplayValuesNeeded != null)
                DisplayValuesNeeded(e);
        }

        /// <summary>
        /// A row of the grid and the entity it shows.
        /// </summary>
        private class GridRow
        {
            internal GridRow(PropertyEnumerator propEnum, ModelEntity entity, string nodeId)
            {
                PropEnum = propEnum;
                Entity = entity;
                NodeId = nodeId;
            }

            internal PropertyEnumerator PropEnum { get; private set; }

            internal ModelEntity Entity { get; private set; }

            internal string NodeId { get; private set; }
        }
    }
}
