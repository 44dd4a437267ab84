/*
 * Encodes and decodes an icon command with FieldFT 0x7d and FieldFC byte 0x71. FieldINFO is a
 * six-byte big-endian header (index, width, height) followed by the bitmap bytes; FieldPD is a 5
 * followed by a two-byte big-endian size. Init builds both arrays from separate values and takes
 * the size from width × height × 2 + 6. The FieldINFO setter here instead parses an incoming array
 * and recomputes the size from its actual length. The ushort constructor runs the parameterless
 * one first, then Init; Clone copies both arrays, and this setter then rewrites FieldPD on the
 * copy.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), Guid("A519CCF0-B29A-42b9-9305-207E6173BF19")]
    public class ExecuteColorIconYCbCr422Big : ColorIconYCbCr422Big, IMessage, IParse
    {
        public ExecuteColorIconYCbCr422Big()
        {
            base.FieldFT = 0x7d;
            base.FieldFC = new byte[] { 0x71 };
            this.FieldPD = new byte[] { 5, 0, 0 };
        }

        public ExecuteColorIconYCbCr422Big(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray) : this()
        {
            // Casting keeps the bit pattern. For example, 40000 becomes -25536 as a short, but
            // Init still writes the same two bytes, 0x9C and 0x40.
            short num = (short) iconProgressiveIndex;
            short num2 = (short) widthPixel;
            short num3 = (short) heightPixel;
            this.Init(num, num2, num3, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(short iconProgressiveIndex, short widthPixel, short heightPixel, ref byte[] bitmapArray)
        {
            long num = 0L;
            // This is the expected payload size, computed in int. A 32 × 32 icon gives 32*32*2+6 =
            // 2054. It depends only on the dimensions, not on the real length of bitmapArray.
            long num2 = ((widthPixel * heightPixel) * 2) + 6;
            if (bitmapArray != null)
            {
                num = bitmapArray.Length;
            }
            // Only the low 16 bits of the size are kept: 2054 = 0x0806 becomes {5, 0x08, 0x06}.
            this.FieldPD = new byte[] { 5, (byte) (num2 >> 8), (byte) num2 };
            long newSize = 6L + num;
            // A null bitmapArray leaves num at 0. That gives a header-only six-byte payload, while
            // FieldPD still states the dimension-based size.
            byte[] buffer = new byte[newSize];
            buffer[0] = (byte) (iconProgressiveIndex >> 8);
            buffer[1] = (byte) iconProgressiveIndex;
            buffer[2] = (byte) (widthPixel >> 8);
            buffer[3] = (byte) widthPixel;
            buffer[4] = (byte) (heightPixel >> 8);
            buffer[5] = (byte) heightPixel;
            for (int i = 0; i < num; i++)
            {
                buffer[6 + i] = bitmapArray[i];
            }
            // Writing through base.FieldINFO runs the ColorIconYCbCr422Big setter, which only
            // decodes the header, and skips this class's setter. As a result the FieldPD built
            // above from the dimensions is kept rather than replaced by one based on the actual
            // length.
            base.FieldINFO = buffer;
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            // BitmapArray is set to the caller's array itself, not to the copy placed inside the
            // payload buffer.
            this.BitmapArray = bitmapArray;
        }

        [DispId(0x33)]
        public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Arrays under six bytes are stored without touching the properties, BitmapArray
                // or FieldPD.
                if ((value != null) && (value.Length >= 6))
                {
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
                    // Everything after the six header bytes becomes BitmapArray. A payload of
                    // exactly six bytes yields an empty array.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 6];
                    for (int i = 6; i < this.FieldINFO.Length; i++)
                    {
                        this.BitmapArray[i - 6] = this.FieldINFO[i];
                    }
                    // Here the size is the actual FieldINFO length. A 32 × 32 payload of 2054
                    // bytes gives {5, 0x08, 0x06}, which matches Init only when the bitmap holds
                    // width*height*2 bytes. Convert.ToUInt16 throws OverflowException for payloads
                    // above 65535 bytes.
                    ushort num2 = Convert.ToUInt16((int) this.FieldINFO.Length);
                    this.FieldPD = new byte[] { 5, (byte) (num2 >> 8), (byte) num2 };
                }
            }
        }

        [DispId(0x34)]
        public string ToString()
        {
            return "ExecuteColorIconYCbCr422Big";
        }

        [DispId(0x35)]
        public IMessage Clone()
        {
            ExecuteColorIconYCbCr422Big big = new ExecuteColorIconYCbCr422Big();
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
