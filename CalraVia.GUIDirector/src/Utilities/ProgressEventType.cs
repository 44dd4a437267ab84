/*
 * Two progress event kinds; VC3ProgressEventHandler takes one as its first argument.
 */
using System;

namespace CalraVia.GUIDirector.Utilities
{
    public enum ProgressEventType
    {
        MaxValue,
        Progress
    }
}
