/*
 * Declares a bool-returning delegate for a ModelEntity that must assign a plugin value and a
 * plugin description as out strings.
 */
using System;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex
{
    internal delegate bool PluginCallRequiredCallback(ModelEntity modelEntity, out String pluginValue, out String pluginDescription);
}
