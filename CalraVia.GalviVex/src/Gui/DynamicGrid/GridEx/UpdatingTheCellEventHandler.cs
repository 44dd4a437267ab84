using System;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.DynamicGrid.GridEx;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Gestore per UpdatingTheCell
    /// </summary>
    /// <param name="nttColumn">Colonna della riga modellizzata</param>
    /// <param name="value">Valore immesso</param>
    /// <param name="errorDescription">Eventuale descrizione di errore</param>
    /// <returns></returns>
    internal delegate bool UpdatingTheCellEventHandler(GridCellEntity nttColumn, object value, out String errorDescription);
}
