/*
 * Lists the value types a model entity can take, with explicit codes from 0 to 16; Undefined is 0,
 * so a default-initialised field of this type reads as Undefined.
 */
using System;
using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipi delle entità del modello
    /// </summary>
    internal enum ModelEntityType
    {
        Undefined = 0,
        Int = 1,
        Float = 2,
        String = 3,
        Date = 4,
        Time = 5,
        DateTime = 6,
        List = 7,
        TagList = 8,
        NumericList = 9,
        PwdOpen = 10,
        Plugin = 11,
        NumericRange = 12,
        TrackBar = 13,
        ResString = 14,
        Counter = 15,
        HVACAddress = 16
    }
}
