/*
 * Declares a delegate that receives a single path string and returns nothing.
 */
using System;

namespace CalraVia.GalviVex
{
    internal delegate void AddProjectXmlPathModifiedEventHandler(String path);
}
