/*
 * Defines a request message on the ColorIconYCbCr422Big base with FieldFT 0x7e, FieldFC byte 0x71
 * and a single zero byte in FieldPD, all set once by the constructor. Clone makes a new instance,
 * so those header values come from the constructor again; it then copies FieldPD and FieldINFO
 * into fresh arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [Guid("8DC31E7E-EF32-4299-B8B0-308FA53CF3C3")]
    public class AskColorIconYCbCr422Big : ColorIconYCbCr422Big, IMessage, IParse
    {
        public AskColorIconYCbCr422Big()
        {
            base.FieldFT = 0x7e;
            base.FieldFC = new byte[] { 0x71 };
            base.FieldPD = new byte[1];
        }

        [DispId(50)]
        public string ToString()
        {
            return "AskColorIconYCbCr422Big";
        }

        [DispId(0x33)]
        public IMessage Clone()
        {
            AskColorIconYCbCr422Big big = new AskColorIconYCbCr422Big();
            byte[] buffer = null;
            if (this.FieldPD != null)
            {
                buffer = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    buffer[i] = this.FieldPD[i];
                }
            }
            big.FieldPD = buffer;
            byte[] buffer2 = null;
            if (this.FieldINFO != null)
            {
                buffer2 = new byte[this.FieldINFO.Length];
                for (int j = 0; j < this.FieldINFO.Length; j++)
                {
                    buffer2[j] = this.FieldINFO[j];
                }
            }
            // This goes through the ColorIconYCbCr422Big FieldINFO setter. A copied payload of six
            // bytes or more therefore also refills IconProgressiveIndex, WidthPixel and
            // HeightPixel on the copy.
            big.FieldINFO = buffer2;
            return big;
        }
    }
}
