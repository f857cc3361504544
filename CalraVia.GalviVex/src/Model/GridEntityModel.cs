using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// The row model of a grid node: its columns.
    /// </summary>
    internal class GridEntityModel
    {
        internal GridEntityModel()
        {
            ColumnList = new List<GridCellEntityModel>();
        }

        internal string NodeId { get; set; }

        internal string DataSource { get; set; }

        internal string Id { get; set; }

        internal string Tag { get; set; }

        internal string TagCom { get; set; }

        internal List<GridCellEntityModel> ColumnList { get; private set; }
    }

    /// <summary>
    /// A column of a grid node: the type, default and checks of its cells.
    /// </summary>
    internal class GridCellEntityModel : ModelEntity
    {
        internal GridCellEntityModel()
            : base()
        {
            WidthType = ColumnWidthType.Auto;
        }

        internal string NodeId { get; set; }

        internal string EntityTypeId { get; set; }

        /// <summary>
        /// Key of the column in the events.
        /// </summary>
        internal string Key { get; set; }

        /// <summary>
        /// Path of the cell's value inside a row element.
        /// </summary>
        internal string RelativeLeaf { get; set; }

        internal string DataSource { get; set; }

        /// <summary>
        /// Name of the column in the grid.
        /// </summary>
        internal string ColumnKey { get; set; }

        internal ColumnWidthType WidthType { get; set; }

        internal int DefaultColumnWidth { get; set; }

        internal int ColumnWidth { get; set; }
    }
}
