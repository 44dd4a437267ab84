/*
 * Declares a delegate carrying a sender object and a message string.
 */
using System;

namespace CalraVia.GalviVex
{
    internal delegate void LogRequiredEventHandler(object sender, String message);
}
