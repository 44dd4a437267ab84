/*
 * Declares a COM-visible delegate that takes a frame's FT byte and FC and PD arrays and returns a
 * bool.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("94BD231C-C75D-42f5-BD96-2441184D5C16")]
    public delegate bool OnValidate(byte ft, byte[] fc, byte[] pd);
}
