/*
 * Declares two delegates: one receives DisplayedValuesNeededEventArgs, the other
 * PropertyButtonClickedEventArgs plus a parameter id string.
 */
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
	internal delegate void DisplayValuesNeededCallback(DisplayedValuesNeededEventArgs e);

	internal delegate void PropertyButtonClickedCallback(PropertyButtonClickedEventArgs e, string parameterId);
}
