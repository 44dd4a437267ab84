/*
 * Decodes an icon payload header. Assigning FieldINFO stores the bytes in the Message base and,
 * when at least six bytes are present, reads IconProgressiveIndex, WidthPixel and HeightPixel from
 * them as three two-byte values. The Ask, Execute and Response icon classes derive from this
 * class, and several of them call this setter through base.FieldINFO. This class never assigns
 * BitmapArray; the Execute and Response subclasses do. Clone builds a plain instance, copies
 * FieldPD and FieldINFO, and the decode runs again on the copy.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [Guid("F82853EC-DBA0-48e7-9FF8-762A0A516674")]
    public class ColorIconYCbCr422Big : Message, IMessage, IParse
    {
        [DispId(40)]
        public short IconProgressiveIndex { get; internal set; }

        [DispId(0x29)]
        public short WidthPixel { get; internal set; }

        [DispId(0x2a)]
        public short HeightPixel { get; internal set; }

        [DispId(0x2b)]
        public byte[] BitmapArray { get; internal set; }

        [DispId(0x2c)]
        public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Shorter arrays, including null and the one-byte index payload, are stored but
                // leave the three properties at their previous values.
                if ((value != null) && (value.Length >= 6))
                {
                    // Each pair is placed high byte into bytes[1] and low byte into bytes[0]. On a
                    // little-endian host ToInt16 therefore reads the payload as big-endian:
                    // 0x00,0x40 in bytes 2-3 gives WidthPixel 64. Values from 0x8000 up come out
                    // negative.
                    byte[] bytes = new byte[2];
                    bytes[1] = this.FieldINFO[0];
                    bytes[0] = this.FieldINFO[1];
                    this.IconProgressiveIndex = BitConverter.ToInt16(bytes, 0);
                    bytes[1] = this.FieldINFO[2];
                    bytes[0] = this.FieldINFO[3];
                    this.WidthPixel = BitConverter.ToInt16(bytes, 0);
                    bytes[1] = this.FieldINFO[4];
                    bytes[0] = this.FieldINFO[5];
                    this.HeightPixel = BitConverter.ToInt16(bytes, 0);
                }
            }
        }

        [DispId(0x2d)]
        public string ToString()
        {
            return "ColorIconYCbCr422Big";
        }

        [DispId(0x2e)]
        public IMessage Clone()
        {
            ColorIconYCbCr422Big big = new ColorIconYCbCr422Big();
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
            big.FieldINFO = buffer2;
            return big;
        }
    }
}
