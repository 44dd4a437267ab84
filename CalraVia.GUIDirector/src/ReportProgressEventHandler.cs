/*
 * Declares two callbacks: an integer progress report, and a collected error with an exit flag.
 */
using System;

namespace CalraVia.GUIDirector
{
    internal delegate void ReportProgressEventHandler(int progress);

    internal delegate void GuiDirectorErrorCollectedEventHandler(object sender, Exception exception, bool exit);
}
