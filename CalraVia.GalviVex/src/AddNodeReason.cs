namespace CalraVia.GalviVex
{
    /// <summary>
    /// Motivo dell'aggiunta di un nodo
    /// </summary>
    internal enum AddNodeReason
    {
        /// <summary>
        /// Lettura dell'xml di progetto
        /// </summary>
        ReadProjectXml = 0,

        /// <summary>
        /// Creazione dai valori di default
        /// </summary>
        CreateFromDefault = 1,

        /// <summary>
        /// Creazione da template select case
        /// </summary>
        CreateSelectCaseTpl = 2
    }
}
