/*
 * Declares a delegate that receives a single Parameter and returns nothing.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void EditorScenarioRequestedEventHandler(Parameter parameter);
}
