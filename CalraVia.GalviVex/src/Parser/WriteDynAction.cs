namespace CalraVia.GalviVex.Parser
{
    /// <summary>
    /// Azioni di scrittura di un nodo dinamico
    /// </summary>
    public enum WriteDynAction
    {
        /// <summary>
        /// Non specificata
        /// </summary>
        NotSpecified = 0,

        /// <summary>
        /// Aggiunta nell'xml
        /// </summary>
        AddXml = 1,

        /// <summary>
        /// Rimozione dall'xml
        /// </summary>
        RemoveXml = 2,

        /// <summary>
        /// Modifica nell'xml
        /// </summary>
        ModifyXml = 3
    }
}
