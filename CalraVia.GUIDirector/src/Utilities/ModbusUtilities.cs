using System;
using System.Collections;
using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.SDCCore;
using CalraVia.Protocol.ProtocolManager.Model;

namespace CalraVia.GUIDirector.Utilities
{
    internal static class ModbusUtilities
    {
        /// <summary>
        /// Traverse the given tree node as a flat tree (ie. all nodes at the same level) adding the results to the list of GUIItemStatus objects
        /// </summary>
        internal static List<GUIItemStatus> GetTreeNodeStatus(List<GenericTreeItem> nodes)
        {
            List<GUIItemStatus> nodeList = new List<GUIItemStatus>();
            // Declared before assignment so the lambda can call itself recursively.
            Action<GenericTreeItem> traverse = null;
            traverse = node => {
                // An unset checked state counts as checked.
                nodeList.Add(new GUIItemStatus(node.LinkedItem.Id, node.Desc, node.IsChecked ?? true));
                // Depth-first, so each parent comes before its children.
                node.Children.ForEach(traverse);
            };

            // Only the first root and its descendants are collected. An empty list throws
            // ArgumentOutOfRangeException.
            traverse(nodes[0]);

            return nodeList;
        }

        /// <summary>
        /// The values of the parameters of the tree by parameter id, as the step panel's
        /// UpdateValues takes them (the categories have none).
        /// </summary>
        internal static Hashtable GetParameterValues(ParametersTree parameters)
        {
            Hashtable values = new Hashtable();
            Action<GenericTreeItem> traverse = null;
            traverse = node => {
                ModbusParameter parameter = node.LinkedItem as ModbusParameter;
                if (parameter != null)
                    values[parameter.Id] = parameter.Value;
                node.Children.ForEach(traverse);
            };
            parameters.NodesTreeWithCategoriesAndParameters.ForEach(traverse);

            return values;
        }
    }
}
