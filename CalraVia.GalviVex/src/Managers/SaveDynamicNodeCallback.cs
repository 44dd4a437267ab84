/*
 * Declares a delegate taking a DynamicNode, a WriteDynAction choosing add, remove or modify, and a
 * GridEntity.
 */
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void SaveDynamicNodeCallback(DynamicNode node, WriteDynAction writeDynAction, GridEntity ntt);
}
