/*
 * Builds and parses an icon command with FieldFT 0x7d and FieldFC byte 0x71. FieldINFO holds a
 * big-endian index, width and height followed by the bitmap bytes, and FieldPD is a 7 followed by
 * a four-byte big-endian size. Init derives that size from the dimensions, while the FieldINFO
 * setter here derives it from the real payload length, so the two agree only when the bitmap holds
 * width × height × 2 bytes. The ushort constructor chains to the parameterless one before calling
 * Init. Clone copies both arrays and lets this setter rebuild FieldPD on the copy.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [Guid("059EBD54-C873-4e5b-9530-482A0C33DBBA"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteColorIconYCbCr422BigEx : ColorIconYCbCr422Big, IMessage, IParse
    {
        public ExecuteColorIconYCbCr422BigEx()
        {
            base.FieldFT = 0x7d;
            base.FieldFC = new byte[] { 0x71 };
            // Until Init or the setter runs, the stated size is zero.
            this.FieldPD = new byte[] { 7, 0, 0, 0, 0 };
        }

        public ExecuteColorIconYCbCr422BigEx(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray) : this()
        {
            // Values above 32767 wrap to negative shorts but keep their bit pattern, so the header
            // bytes written by Init still match the ushort input.
            short num = (short) iconProgressiveIndex;
            short num2 = (short) widthPixel;
            short num3 = (short) heightPixel;
            this.Init(num, num2, num3, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(short iconProgressiveIndex, short widthPixel, short heightPixel, ref byte[] bitmapArray)
        {
            long num = 0L;
            // For a 100 × 50 icon this is 100*50*2+6 = 10006. A null bitmapArray does not change
            // it.
            long num2 = ((widthPixel * heightPixel) * 2) + 6;
            if (bitmapArray != null)
            {
                num = bitmapArray.Length;
            }
            // All four bytes of the size are written, most significant first: 10006 = 0x00002716
            // becomes {7, 0x00, 0x00, 0x27, 0x16}.
            this.FieldPD = new byte[] { 7, (byte) (num2 >> 0x18), (byte) (num2 >> 0x10), (byte) (num2 >> 8), (byte) num2 };
            long newSize = 6L + num;
            // The payload is six header bytes plus however many bitmap bytes were given, which is
            // zero when bitmapArray is null.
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
            // Using base.FieldINFO bypasses this class's setter. FieldPD therefore keeps the
            // dimension-based size from Init instead of being recomputed from the array length.
            base.FieldINFO = buffer;
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            // BitmapArray refers to the caller's array, not to the bytes inside the payload
            // buffer.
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
                // Under six bytes, including null, the array is stored, but BitmapArray, the
                // header properties and FieldPD are left as they were.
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
                    // Every byte after the header becomes BitmapArray. A six-byte payload gives an
                    // empty array.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 6];
                    for (int i = 6; i < this.FieldINFO.Length; i++)
                    {
                        this.BitmapArray[i - 6] = this.FieldINFO[i];
                    }
                    // Any array length is non-negative and fits a uint, so this conversion cannot
                    // overflow, unlike the two-byte variant. A 2054-byte payload gives {7, 0, 0,
                    // 0x08, 0x06}.
                    uint num2 = Convert.ToUInt32((int) this.FieldINFO.Length);
                    this.FieldPD = new byte[] { 7, (byte) (num2 >> 0x18), (byte) (num2 >> 0x10), (byte) (num2 >> 8), (byte) num2 };
                }
            }
        }

        [DispId(0x34)]
        public string ToString()
        {
            return "ExecuteColorIconYCbCr422BigEx";
        }

        [DispId(0x35)]
        public IMessage Clone()
        {
            ExecuteColorIconYCbCr422BigEx yex = new ExecuteColorIconYCbCr422BigEx();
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
            yex.FieldINFO = buffer2;
            return yex;
        }
    }
}
