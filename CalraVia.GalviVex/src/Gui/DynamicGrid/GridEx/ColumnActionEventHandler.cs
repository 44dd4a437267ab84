using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Handler per un'azione su una colonna
    /// </summary>
    /// <param name="theColumn">Colonna interessata</param>
    internal delegate void ColumnActionEventHandler(GridEXColumn theColumn);
}
