namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipi di larghezza delle colonne
    /// </summary>
    internal enum ColumnWidthType
    {
        /// <summary>
        /// Fissa
        /// </summary>
        Fixed = 1,

        /// <summary>
        /// In percentuale
        /// </summary>
        Percentuage = 2,

        /// <summary>
        /// Automatica
        /// </summary>
        Auto = 4
    }
}
