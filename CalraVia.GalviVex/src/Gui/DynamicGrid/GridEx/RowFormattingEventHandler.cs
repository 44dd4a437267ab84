using Janus.Windows.GridEX;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Handler per inserire colori o clausole su una riga
    /// </summary>
    /// <param name="e">Instanza di RowLoadEventArgs</param>
    internal delegate void RowFormattingEventHandler(RowLoadEventArgs e);
}
