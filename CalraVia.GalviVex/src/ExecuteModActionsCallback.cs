/*
 * Declares a delegate taking a Node, an origin ModelEntity and an origin GridEntity row.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex
{
    internal delegate void ExecuteModActionsCallback(Node node, ModelEntity originEntity, GridEntity originRow);
}
