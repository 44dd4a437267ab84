using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Handler per il doppio click su una cella
    /// </summary>
    /// <param name="row">Riga attiva</param>
    /// <param name="cell">Cell on which event is</param>
    internal delegate void CellDoubleClickActionEventHandler(GridEntity row, GridCellEntity cell);
}
