using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Validity
{
    /// <summary>
    /// Makes the validity items of the formal errors of the component.
    /// </summary>
    internal static class FormalValidityItems
    {
        /// <summary>
        /// An error at the entity's leaf; a grid cell gives its row id, data source and relative leaf.
        /// </summary>
        internal static ValidityItem Create(ModelEntity ntt, string message)
        {
            ValidityItem item = new ValidityItem { Severity = Severity.Error, Leaf = ntt.Leaf, ItemValidityDescription = message };
            GridCellEntity cell = ntt as GridCellEntity;
            if (cell != null)
            {
                item.ItemId = cell.Id;
                item.DataSource = cell.Model.DataSource;
                item.RelativeLeaf = cell.Model.RelativeLeaf;
            }
            return item;
        }
    }
}
