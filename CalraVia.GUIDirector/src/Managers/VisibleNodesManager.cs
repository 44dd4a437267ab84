/*
 * Holds one shared list of parameter tree items and raises VisibleNodesModified with it whenever
 * SetVisibleNodes replaces it. A null list is stored as an empty one, so readers and handlers
 * never get null.
 */
using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>The parameter tree of the device with the nodes the user chose to see; a change is announced.</summary>
    internal class VisibleNodesManager
    {
        private static readonly VisibleNodesManager _instance = new VisibleNodesManager();
        private List<GenericTreeItem> _visibleNodes = new List<GenericTreeItem>();

        internal event VisibleNodesModifiedHandler VisibleNodesModified;

        internal static VisibleNodesManager GetInstance()
        {
            return _instance;
        }

        internal List<GenericTreeItem> GetVisibleNodes()
        {
            // Returns the stored list itself, and changing it in place raises no event.
            return _visibleNodes;
        }

        internal void SetVisibleNodes(List<GenericTreeItem> visibleNodes)
        {
            _visibleNodes = visibleNodes ?? new List<GenericTreeItem>();
            if (VisibleNodesModified != null)
                VisibleNodesModified(_visibleNodes);
        }
    }
}
