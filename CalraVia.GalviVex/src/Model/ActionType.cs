namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipi di azione
    /// </summary>
    internal enum ActionType
    {
        /// <summary>
        /// Non definito
        /// </summary>
        Undefined = 0,

        /// <summary>
        /// Aggiunta di un nodo
        /// </summary>
        AddNode = 1,

        /// <summary>
        /// Rimozione di un nodo
        /// </summary>
        RemoveNode = 2,

        /// <summary>
        /// Aggiornamento etichetta
        /// </summary>
        LabelRefresh = 3,

        /// <summary>
        /// Aggiunta/rimozione di un item su una entità esterna
        /// </summary>
        AddOrRemoveItemToExternalEntity = 4,

        /// <summary>
        /// Modifica del valore di una colonna collegata
        /// </summary>
        OnChangeValueLinkedColumn = 5,

        /// <summary>
        /// Nasconde un nodo
        /// </summary>
        HideNode = 6,

        /// <summary>
        /// Mostra un nodo
        /// </summary>
        ShowNode = 7
    }
}
