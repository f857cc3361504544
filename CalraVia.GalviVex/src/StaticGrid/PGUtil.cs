using System.Linq;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.StaticGrid
{
    /// <summary>
    /// Helpers of the property grid.
    /// </summary>
    internal static class PGUtil
    {
        /// <summary>
        /// Gives each parameter's row its image: the image of the selected list item, else the
        /// parameter's own.
        /// </summary>
        internal static void SetPropertyImgList(PGParametersManager pGrid, PGImagesContainer images, Entities model)
        {
            model.GetAllParameters().ForEach(p =>
            {
                PropertyEnumerator propEnum = pGrid.GetPropertyEnum(p.Id);
                if (propEnum == null)
                    return;
                ListItem item = p.List.Find(i => i.Value == p.Value);
                string imageId = item != null && !string.IsNullOrEmpty(item.Img) ? item.Img : p.IdImgList.FirstOrDefault();
                propEnum.Property.Image = images.GetImage(imageId);
            });
        }
    }
}
