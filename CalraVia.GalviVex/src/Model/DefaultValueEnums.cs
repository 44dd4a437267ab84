using System;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Modalità del valore di default di una colonna
    /// </summary>
    internal enum E_DefValColMode
    {
        /// <summary>
        /// Range
        /// </summary>
        Range = 0,

        /// <summary>
        /// Singolo
        /// </summary>
        Single = 1
    }

    /// <summary>
    /// Modalità del valore di default
    /// </summary>
    internal enum E_DefValModality
    {
        /// <summary>
        /// Valore
        /// </summary>
        Value = 0,

        /// <summary>
        /// Range
        /// </summary>
        Range = 1,

        /// <summary>
        /// Minimo
        /// </summary>
        Min = 2,

        /// <summary>
        /// Massimo
        /// </summary>
        Max = 3
    }

    /// <summary>
    /// Tipo di range del valore di default
    /// </summary>
    internal enum E_DefValRangeType
    {
        /// <summary>
        /// Da tag
        /// </summary>
        Tag = 0,

        /// <summary>
        /// Fisso
        /// </summary>
        Fix = 1
    }
}
