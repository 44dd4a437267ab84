/*
 * Defines a request message with FieldFT 0x7e, FieldFC byte 0x6d and FieldPD {1}, optionally
 * carrying one index byte in FieldINFO. The indexed constructor both stores that byte and sets
 * IconProgressiveIndex. Clone rebuilds the header through the parameterless constructor before
 * copying FieldPD and FieldINFO.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), Guid("63ABAC89-B319-481c-AB04-36003600C8BF")]
    public class AskColorIconYCbCr422BigEx : ColorIconYCbCr422Big, IMessage, IParse
    {
        public AskColorIconYCbCr422BigEx()
        {
            base.FieldFT = 0x7e;
            base.FieldFC = new byte[] { 0x6d };
            base.FieldPD = new byte[] { 1 };
        }

        public AskColorIconYCbCr422BigEx(short index)
        {
            base.FieldFT = 0x7e;
            base.FieldFC = new byte[] { 0x6d };
            base.FieldPD = new byte[] { 1 };
            int newSize = 1;
            byte[] buffer = new byte[newSize];
            // Only the low byte of index is kept. For example, 300 is sent as 44, while
            // IconProgressiveIndex below still holds 300.
            buffer[0] = (byte) index;
            // This one-byte array is shorter than the six bytes the inherited setter needs before
            // it decodes anything. The setter therefore leaves the header properties alone, and
            // the index has to be assigned explicitly on the next line.
            this.FieldINFO = buffer;
            this.IconProgressiveIndex = index;
        }

        [DispId(50)]
        public string ToString()
        {
            return "AskColorIconYCbCr422BigEx";
        }

        [DispId(0x33)]
        public IMessage Clone()
        {
            AskColorIconYCbCr422BigEx yex = new AskColorIconYCbCr422BigEx();
            byte[] buffer = null;
            if (this.FieldPD != null)
            {
                buffer = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    buffer[i] = this.FieldPD[i];
                }
            }
            yex.FieldPD = buffer;
            byte[] buffer2 = null;
            if (this.FieldINFO != null)
            {
                buffer2 = new byte[this.FieldINFO.Length];
                for (int j = 0; j < this.FieldINFO.Length; j++)
                {
                    buffer2[j] = this.FieldINFO[j];
                }
            }
            // A cloned one-byte payload is too short to be decoded, so the copy's
            // IconProgressiveIndex stays at its default of 0.
            yex.FieldINFO = buffer2;
            return yex;
        }
    }
}
