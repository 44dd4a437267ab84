/*
 * Declares a bool-returning delegate taking a component id, a DynamicNode, a NodeEvent, a
 * GridCellEntity and the displayed text.
 */
using System;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
   internal delegate bool GridCellEntityModEvStaticHandler(int componentId, DynamicNode tiedNode, NodeEvent stringModEvent, GridCellEntity col, String displayedText);
}
