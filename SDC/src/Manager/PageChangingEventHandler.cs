namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// The delegate to the event sended over the page changing.
    /// </summary>
    /// <returns>true if the page can be changed, false if the change page event has been cancelled</returns>
    internal delegate bool PageChangingEventHandler();
}
