/*
 * Declares a callback type that receives the visible GenericTreeItem nodes.
 */
using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.GUIDirector.Managers
{
    internal delegate void VisibleNodesModifiedHandler(List<GenericTreeItem> visibleNodes);
}
