using System;

namespace CalraVia.GalviVex
{
    /// <summary>
    /// Handler per la modifica di una proprietà di un nodo di tipo linked
    /// </summary>
    /// <param name="id">Id della entità che ha scatenato l'evento</param>
    /// <param name="linkedNode">Name del nodo linked da aggiornare</param>
    /// <param name="value">Nuovo valore da utilizzare</param>
    public delegate void LinkedPropertyValueChangedEventHandler(Int32 id, String linkedNode, String value);
}
