using System.Linq;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.StaticGrid.Builder
{
    /// <summary>
    /// Fills the property grid from the model and answers its requests.
    /// </summary>
    internal static class PGParamsMgrBuilder
    {
        /// <summary>
        /// Member of the parameters the grid shows and edits.
        /// </summary>
        private const string VALUE_MEMBER = "Value";

        /// <summary>
        /// A row for every category of the file (root categories in file order), its parameters
        /// and then its child categories.
        /// </summary>
        internal static void Build(PGParametersManager pGrid, Entities model)
        {
            int id = 0;
            foreach (Category category in model.GetAllCategories().Where(c => c.IsRoot).OrderBy(c => c.Order))
                AddCategory(pGrid, null, category, ref id);
        }

        /// <summary>
        /// Shows the rows of the node.
        /// </summary>
        internal static void DrawGridBasedOnSelectedNodeId(PGParametersManager pGrid, Entities model, string nodeId)
        {
            pGrid.ShowNode(nodeId);
        }

        /// <summary>
        /// The texts of the list of the property's parameter.
        /// </summary>
        internal static void PopulateValue(PGParametersManager pGrid, DisplayedValuesNeededEventArgs e, Entities model)
        {
            Parameter p = model.GetParameter(pGrid.GetIdParameter(e.PropertyEnum.Property.Id.ToString()));
            e.DisplayedValues = p == null ? new string[0] : p.List.Select(item => item.Text).ToArray();
        }

        /// <summary>
        /// Keeps the edited row in view, while the rows change after the edit.
        /// </summary>
        internal static void SetFirstVisibleRow(PGParametersManager pGrid)
        {
            if (pGrid.SelectedProperty != null)
                pGrid.EnsureVisible(pGrid.SelectedProperty);
        }

        private static void AddCategory(PGParametersManager pGrid, PropertyEnumerator parent, Category category, ref int id)
        {
            PropertyEnumerator catEnum = pGrid.AppendCategory(parent, ++id, category.GetDescription(), category.GetComment());
            pGrid.AddCategoryProperty(catEnum, category);
            foreach (Parameter p in category.Parameters.OrderBy(p => p.Order))
            {
                PropertyEnumerator propEnum = pGrid.AppendProperty(catEnum, ++id, p.GetDescription(), p, VALUE_MEMBER, GetFeel(p.Type), p.GetComment());
                pGrid.AddParameterProperty(propEnum, p, category.NodeId);
            }
            foreach (Category child in category.Categories.OrderBy(c => c.Order))
                AddCategory(pGrid, catEnum, child, ref id);
        }

        /// <summary>
        /// Lists are picked, plugins and the scenario are edited by their button, the rest typed.
        /// </summary>
        private static PropertyFeel GetFeel(ModelEntityType type)
        {
            switch (type)
            {
                case ModelEntityType.List:
                case ModelEntityType.NumericList:
                case ModelEntityType.TagList:
                    return PropertyFeel.List;
                case ModelEntityType.Plugin:
                case ModelEntityType.EditorScenari:
                    return PropertyFeel.Button;
                default:
                    return PropertyFeel.Text;
            }
        }
    }
}
