/*
 * Holds one shared constant, DefaultLogin, whose value is zero.
 */
#region using

using System;

#endregion using

namespace CalraVia.GUIDirector.Utilities
{
    class GUIDirectorConstants
    {
        internal const Int32 DefaultLogin = 0;
    }
}
