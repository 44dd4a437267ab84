/*
 * Exposes a frame's FT byte and its FC and PD byte arrays as read-write properties with fixed COM
 * dispatch IDs.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("A98BE67E-E6AD-43bb-8B0C-D2EA2C6BE542")]
    public interface IParse
    {
        [DispId(1)]
        byte FieldFT { get; set; }

        [DispId(2)]
        byte[] FieldFC { get; set; }

        [DispId(3)]
        byte[] FieldPD { get; set; }
    }
}
