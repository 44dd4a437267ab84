namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Enumeratore per definire il tipo di aggiunta device in funzione dell'operazione
    /// in corso di svolgimento da parte dell'utente
    /// </summary>
    internal enum AddDeviceMode
    {
        Unknown = -1,
        Import = 0x0001,
        AddDevice = 0x0002,
        DragDrop = 0x0004,
        CopyAndPaste = 0x0008
    }
}
