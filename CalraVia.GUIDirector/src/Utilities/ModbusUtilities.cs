/*
 * Flattens a tree of GenericTreeItem nodes into GUIItemStatus entries, visiting each parent before
 * its children, starting from the first root only.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.SDCCore;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.GUIDirector.Utilities
{
    static class ModbusUtilities
    {
        internal static List<GUIItemStatus> GetTreeNodeStatus(List<GenericTreeItem> nodes)
        {
            List<GUIItemStatus> _nodeList = new List<GUIItemStatus>();
            // The delegate is declared as null first so the lambda can call itself recursively.
            Action<GenericTreeItem> traverse = null;
            traverse = n => {
                // A node whose IsChecked has no value is recorded as checked (true).
                _nodeList.Add(new GUIItemStatus(n.LinkedItem.Id, n.Desc, n.IsChecked.HasValue ? n.IsChecked.Value : true));
                n.Children.ForEach(traverse);
            };
            // Only nodes[0] and its descendants are visited, and an empty list throws
            // ArgumentOutOfRangeException.
            traverse(nodes[0]);
            return _nodeList;
        }
    }
}
