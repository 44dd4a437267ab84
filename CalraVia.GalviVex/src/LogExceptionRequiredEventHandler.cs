/*
 * Declares a delegate carrying a sender, a source description string and an Exception.
 */
using System;

namespace CalraVia.GalviVex
{
    internal delegate void LogExceptionRequiredEventHandler(object sender, String sourceDescription, Exception ex);
}
