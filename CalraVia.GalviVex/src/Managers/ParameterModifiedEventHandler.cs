/*
 * Declares a delegate that receives a Node, a Parameter and the displayed text string.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void ParameterModifiedEventHandler(Node tiedNode, Parameter parameter, string displayedText);
}
