namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A cell of a grid row: a value of its column's type, starting at the column's default.
    /// </summary>
    internal class GridCellEntity : ModelEntity
    {
        internal GridCellEntity(GridCellEntityModel column, int rowId)
            : base()
        {
            Model = column;
            EntityId = rowId;
            Id = rowId.ToString();
            Type = column.Type;
            Tag = column.Tag;
            TagComm = column.TagComm;
            LocalizeTag = column.LocalizeTag;
            Leaf = column.Leaf;
            Mandatory = column.Mandatory;
            ReadOnly = column.ReadOnly;
            RegExp = column.RegExp;
            RegExpMsg = column.RegExpMsg;
            Range = column.Range;
            List = column.List;
            PluginType = column.PluginType;
            PluginNode = column.PluginNode;
            PluginUseSetValues = column.PluginUseSetValues;
            Plugin = column.Plugin;
            DefaultValue = column.DefaultValue;
            Value = column.DefaultValue;
        }

        internal GridCellEntityModel Model { get; private set; }

        /// <summary>
        /// Id of the row.
        /// </summary>
        internal int EntityId { get; private set; }
    }
}
