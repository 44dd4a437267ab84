namespace CalraVia.GalviVex.Gui
{
    /// <summary>
    /// Interfaccia per tutti i componenti/controlli del plugin dei parametri
    /// </summary>
    internal interface IGalviVexControl
    {
        /// <summary>
        /// Richiede la disponibilità del plugin del parametriper il plugin (e tutti i suoi componenti di dialogo asincrono)
        /// </summary>
        bool GetInvokeRequired();
    }
}
