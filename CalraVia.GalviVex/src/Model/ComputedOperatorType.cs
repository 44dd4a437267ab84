namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Operatori per i valori calcolati
    /// </summary>
    internal enum ComputedOperatorType
    {
        /// <summary>
        /// Somma
        /// </summary>
        sum = 0,

        /// <summary>
        /// Differenza
        /// </summary>
        diff = 1,

        /// <summary>
        /// Concatenazione
        /// </summary>
        concat = 2,

        /// <summary>
        /// Sconosciuto
        /// </summary>
        unknown = 3
    }
}
