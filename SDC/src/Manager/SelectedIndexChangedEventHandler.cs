using System;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// The delegate to the event trigered on Selected Index Change event.
    /// </summary>
    /// <param name="currentIndex">Current Index</param>
    internal delegate void SelectedIndexChangedEventHandler(int currentIndex);
}
