/*
 * Decodes an icon payload header for the MessageSoft family. Assigning FieldINFO stores the bytes
 * and, from six bytes on, reads a big-endian index, width and height into the properties. This
 * class declares BitmapArray but never assigns it. Clone(pd) builds a new instance whose FieldPD
 * is the given pd and whose FieldINFO is a copy of this one, decoded again by the same setter.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("A3254674-CE2B-4baa-BBEE-820576A24C70")]
    public class sfColorIconYCbCr422Big : MessageSoft, IMessageSoft, IMessage, IParse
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
                // Below six bytes, including null, the array is stored and the three properties
                // keep their earlier values.
                if ((value != null) && (value.Length >= 6))
                {
                    // The bytes are swapped into bytes[1] and bytes[0] so that a little-endian
                    // ToInt16 reads them as big-endian: 0x01,0x00 in bytes 4-5 gives HeightPixel
                    // 256.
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
            return "sfColorIconYCbCr422Big";
        }

        [DispId(0x2e)]
        public IMessageSoft Clone(byte[] pd)
        {
            sfColorIconYCbCr422Big message1 = new sfColorIconYCbCr422Big();
            // FieldPD is taken from the argument rather than from this message. FieldFT and
            // FieldFC are not copied either.
            message1.FieldPD = pd;
            byte[] buffer = null;
            if (this.FieldINFO != null)
            {
                buffer = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    buffer[i] = this.FieldINFO[i];
                }
            }
            message1.FieldINFO = buffer;
            return message1;
        }
    }
}
