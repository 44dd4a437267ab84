namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Modalità di visualizzazione di un nodo
    /// </summary>
    internal enum NodeViewMode
    {
        /// <summary>
        /// Griglia delle proprietà
        /// </summary>
        PropertyGrid = 0,

        /// <summary>
        /// Griglia
        /// </summary>
        Grid = 1
    }
}
