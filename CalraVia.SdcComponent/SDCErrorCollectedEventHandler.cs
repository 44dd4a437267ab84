using System;

namespace CalraVia.SdcComponent
{
    /// <summary>An error that a part of a component collected, handed to the component to report.</summary>
    public delegate void SDCErrorCollectedEventHandler(object sender, Exception ex);
}
