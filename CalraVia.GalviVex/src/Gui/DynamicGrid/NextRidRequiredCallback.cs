using System;

namespace CalraVia.GalviVex.Gui.DynamicGrid
{
    /// <summary>
    /// Delegato restituito al controllo dal quale dovremmo chiedere
    /// il prossimo valore della chiave primaria/identificativo
    /// </summary>
    /// <returns>Stringa con il valore/identificativo della prossima riga</returns>
    internal delegate String NextRidRequiredCallback();
}
