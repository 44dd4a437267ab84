using Janus.Windows.GridEX;
using System.Windows.Forms;
using CalraVia.GalviVex.Utility;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// Possíbili direzioni per lo spostamento di una riga
    /// </summary>
    internal enum RowMoveDirection
    {
        /// <summary>
        /// Su
        /// </summary>
        Up = 0,
        /// <summary>
        /// Giù
        /// </summary>
        Down
    }

    internal delegate void ArrowEnabledChangedEventHandler(bool enableUp, bool enableDown);
}
