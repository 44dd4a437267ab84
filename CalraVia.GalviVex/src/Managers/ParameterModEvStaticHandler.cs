/*
 * Declares a bool-returning delegate taking a component id, a Node, a NodeEvent, a Parameter and
 * the displayed text.
 */
using System;
using CalraVia.GalviVex.Model;
 

namespace CalraVia.GalviVex.Managers
{
   internal delegate bool ParameterModEvStaticHandler(int componentId, Node tiedNode, NodeEvent stringModEvent, Parameter parameter, String displayedText);
}
