/*
 * Declares a delegate taking a DynamicNode and a GridEntity and returning nothing.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void GridEntityAddedCallback(DynamicNode node, GridEntity ntt);
}
