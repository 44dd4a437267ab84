using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Handler per il click su una cella
    /// </summary>
    /// <param name="row">Riga selezionata al momento del click</param>
    /// <param name="column">Column on which event is</param>
    internal delegate void CellActionEventHandler(GridEXRow row, GridEXColumn column);
}
