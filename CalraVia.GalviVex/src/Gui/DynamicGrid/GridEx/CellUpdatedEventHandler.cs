using System;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Gui.DynamicGrid.GridEx
{
    /// <summary>
    /// Handler per l'aggiornamento di una cella
    /// </summary>
    /// <param name="columnTag">Tag della colonna</param>
    /// <param name="ntt">Riga modellizzata</param>
    /// <param name="value">Nuovo valore</param>
    internal delegate void CellUpdatedEventHandler(String columnTag, GridEntity ntt, String value);
}
