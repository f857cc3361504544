/*
 * Models one row of a grid, built from a GridEntityModel with one GridCellEntity per model column.
 * A second constructor also fills each cell's value from an XML item node. Rows sort by Order
 * through Compare. Equality and hashing use Id, NodeId and EntityTypeId.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.GalviVex.Managers;
using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
    internal class GridEntity
    {
        internal int Id { get; set; }
        internal int Order { get; set; }
        internal int TabPageId { get; set; }
        internal List<GridCellEntity> Entities { get; set; }
        internal string EntityTypeId { get; set; }
        internal string NodeId { get; set; }

        /// <summary>
        /// Shared defaults for both public constructors: Id and TabPageId are -1, the string ids
        /// are empty, and the cell list starts empty.
        /// </summary>
        private GridEntity(int order)
        {
            Order = order;
            TabPageId = -1;
            Id = -1;
            EntityTypeId = string.Empty;
            NodeId = string.Empty;
            Entities = new List<GridCellEntity>();
        }

        internal GridEntity(GridEntityModel entityModel, int order, int id)
            : this(order)
        {
            EntityTypeId = entityModel.Id;
            NodeId = entityModel.NodeId;
            Id = id;

            GridCellEntity cell;

            foreach (GridCellEntityModel column in entityModel.ColumnList)
            {
                cell = new GridCellEntity(column, Id);
                // Each cell's model takes the row's entity type and node id, so a cell can be
                // traced back to its row.
                cell.Model.EntityTypeId = entityModel.Id;
                cell.Model.NodeId = NodeId;

                // Plugin cells get their starting value from PluginManager when they are built.
                if (cell.Type == ModelEntityType.Plugin)
                {
                    PluginManager.SetPluginValue(cell);
                }

                Entities.Add(cell);
            }
        }

        internal GridEntity(GridEntityModel model, XmlNode itemNode, int order, int id)
            : this(model, order, id)
        {
            foreach (GridCellEntity cellEntity in Entities)
            {
                // Each cell's RelativeLeaf is evaluated against itemNode. A leaf that matches no
                // node gives a null node, and this line then throws. Each cell's Id becomes the
                // row Id as text.
                cellEntity.Value = itemNode.SelectSingleNode(cellEntity.Model.RelativeLeaf).InnerXml;
                cellEntity.Id = Id.ToString();
            }
        }

        /// <summary>
        /// Sorts in ascending Order and fits the Comparison delegate used by List.Sort.
        /// </summary>
        internal static int Compare(GridEntity d1, GridEntity d2)
        {
            return d1.Order.CompareTo(d2.Order);
        }

        internal GridCellEntity GetEntityByColumnKey(string columnKey)
        {
            var filteredCollection = from col in Entities
                                     where col.Model.ColumnKey.Equals(columnKey)
                                     select col;

            List<GridCellEntity> result = filteredCollection.ToList();

            // When no column key matches, a BTException with no message is thrown. When several
            // match, the first in column order is returned.
            if (result == null || result.Count <= 0)
            {
                throw new BTException();
            }
            
            return result[0];
        }

        public override bool Equals(object obj)
        {
            GridEntity controlEntity = obj as GridEntity;
            if (controlEntity == null)
            {
                return false;
            }

            // Order, TabPageId and the cells are not compared, so two rows with different Order
            // can be equal.
            return ((controlEntity.Id == this.Id) &&
                    (controlEntity.NodeId.Equals(this.NodeId) &&
                    (controlEntity.EntityTypeId.Equals(this.EntityTypeId))));
        }

        public override int GetHashCode()
        {
            // The fields Equals compares, so equal instances hash alike in a dictionary or set.
            return Id ^ (NodeId ?? string.Empty).GetHashCode() ^ (EntityTypeId ?? string.Empty).GetHashCode();
        }

        public override string ToString()
        {
            return string.Format("Id={0};Order={1}", Id.ToString(), Order.ToString());
        }
    }
}
