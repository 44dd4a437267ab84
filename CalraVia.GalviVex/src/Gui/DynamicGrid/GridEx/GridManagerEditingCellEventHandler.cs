using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Delegato per gli eventi dell'EditingCell
    /// </summary>
    /// <param name="e">Instanza di EditingCellEventArgs</param>
    /// <param name="r">Instanza della riga collegata</param>
    internal delegate void GridManagerEditingCellEventHandler(EditingCellEventArgs e, GridEXRow r);
}
