/*
 * Models black-and-white icon messages whose INFO payload starts with a 16-bit icon index, high
 * byte first, then width and height, followed by packed bitmap bytes. BWIcon decodes that header
 * whenever FieldINFO is assigned. The Ask, Response and Execute subclasses set frame types 126,
 * 127 and 125, and function code 0x6A, in their constructors. Response and Execute build INFO from
 * typed arguments in Init, or decode it with the bitmap in their FieldINFO setters; both then call
 * UpdateFieldINFO, which rewrites FieldPD as 0x05 plus the INFO length and recomputes the FCS.
 * BWIconBig uses a six-byte header with 16-bit width and height, and its own members leave PD and
 * FCS alone.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

#pragma warning disable 1591

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Base of the icon messages; its header properties only mirror INFO and can be set only inside
    /// this assembly. The Guid and DispId attributes fix the COM identity of the class and its
    /// members, so changing them breaks existing COM clients.
    /// </summary>
    [Guid("2FB61F58-9655-4326-A45F-49CF0AD27938")]
    public class BWIcon : Message, IMessage, IParse
    {
        /// <summary>
        /// Read from INFO bytes 0 and 1 as an unsigned 16-bit value and then cast to short, so
        /// indices of 0x8000 and above appear negative; 0xFFFF reads as -1.
        /// </summary>
        [DispId(40)]
        public short IconProgressiveIndex { get; internal set; }
        /// <summary>
        /// Taken from INFO byte 2, and HeightPixel from byte 3, so each dimension is limited to
        /// 0..255.
        /// </summary>
        [DispId(41)]
        public byte WidthPixel { get; internal set; }
        [DispId(42)]
        public byte HeightPixel { get; internal set; }
        /// <summary>
        /// BWIcon's own setter never fills this; only the Response and Execute setters and Init do.
        /// </summary>
        [DispId(43)]
        public byte[] BitmapArray { get; internal set; }

        /// <summary>
        /// Hides the inherited property with new, so this decoding runs only when the object is
        /// used through a BWIcon-typed reference; an assignment made through a Message reference
        /// stores the bytes without decoding.
        /// </summary>
        [DispId(44)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Null or fewer than four bytes: the array is still stored, but the header
                // properties keep their earlier values.
                if (value != null && value.Length >= 4)
                {
                    // The two bytes are swapped into a scratch buffer so that BitConverter on a
                    // little-endian host reads them high byte first: INFO 01 02 gives index 0x0102
                    // = 258.
                    byte[] barray = new byte[2];
                    barray[0] = this.FieldINFO[1];
                    barray[1] = this.FieldINFO[0];
                    this.IconProgressiveIndex = (short)BitConverter.ToUInt16(barray, 0);
                    this.WidthPixel = this.FieldINFO[2];
                    this.HeightPixel = this.FieldINFO[3];
                }
            }
        }

        /// <summary>
        /// Hides object.ToString rather than overriding it, so this fixed name is returned only
        /// through a BWIcon-typed reference.
        /// </summary>
        [DispId(45)]
        new public string ToString()
        {
            return "BWIcon";
        }

        /// <summary>
        /// Copies PD and INFO into new arrays; FT and FC on the copy are whatever a new instance
        /// starts with. INFO is assigned last so the header decoding runs on the copy.
        /// </summary>
        [DispId(46)]
        new public IMessage Clone()
        {
            BWIcon m = new BWIcon();
            byte[] barray = null;
            // A null PD on the source stays null on the copy.
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }

        /// <summary>
        /// Keeps FieldPD in step with INFO for every frame type except 126. PD becomes 0x05
        /// followed by the INFO length, high byte first, with a floor of 4, so a missing or short
        /// INFO still declares the header. Example: 4 header bytes plus 13 bitmap bytes give l = 17
        /// and PD 05 00 11. PD is rewritten before CalculateFCS, so that call sees the new length
        /// bytes.
        /// </summary>
        protected void UpdateFieldINFO()
        {
            if (this.FieldFT != 126)
            {
                int l = 4;
                if (base.FieldINFO != null)
                {
                    l = Math.Max(base.FieldINFO.Length, 4);
                }
                this.FieldPD = new byte[3];
                this.FieldPD[0] = 5;
                this.FieldPD[1] = (byte)((ushort)l >> 8);
                this.FieldPD[2] = (byte) (ushort)l;
            }
            this.CalculateFCS();
        }
    }

    /// <summary>
    /// Request form with frame type 126. UpdateFieldINFO skips that type, so its one-byte PD 00 is
    /// never rewritten by that method.
    /// </summary>
    [Guid("5B890CC5-D0DB-4baa-B4A7-3A0B73EDAD07")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskBWIcon : BWIcon, IMessage, IParse
    {
        public AskBWIcon()
            : base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x6A };
            this.FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        new public string ToString()
        {
            return "AskBWIcon";
        }

        /// <summary>
        /// Same copy scheme as BWIcon.Clone. AskBWIcon does not hide FieldINFO, so the INFO
        /// assignment goes through BWIcon's setter.
        /// </summary>
        [DispId(51)]
        new public IMessage Clone()
        {
            AskBWIcon m = new AskBWIcon();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    /// <summary>
    /// Reply form carrying the bitmap, frame type 127.
    /// </summary>
    [Guid("C05B1B2D-5ED5-46c9-BD28-81FC7990A878")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseBWIcon : BWIcon, IMessage, IParse
    {
        public ResponseBWIcon()
            : base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x6A };
            // PD starts as 05 00 00 and matches INFO only after Init or the FieldINFO setter has
            // run UpdateFieldINFO.
            this.FieldPD = new byte[] { 0x05, 0x00, 0x00 };
        }

        /// <summary>
        /// The ushort index is cast to short for Init. Init splits it back with an unsigned shift,
        /// so the bit pattern survives: 65535 becomes -1 and returns to FF FF.
        /// </summary>
        public ResponseBWIcon(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
        {
            this.Init((short)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Builds INFO from the index (high byte first), width, height and the bitmap bytes as
        /// given, then mirrors the values into the properties. l3 is 4 header bytes plus
        /// width*height bits rounded up to whole bytes. For 10x10 that is 100 bits; 100 % 8 = 4, so
        /// 12 + 1 + 4 = 17. For 16x16 it is 32 + 4 = 36. The product is computed in int, so 255x255
        /// still fits.
        /// </summary>
        [DispId(50)]
        new public void Init(short iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            long l2 = 0;
            long l3 = 0;
            if (((widthPixel * heightPixel) % 8) == 0)
            {
                l3 = ((widthPixel * heightPixel) / 8) + 4;
            }
            else
            {
                l3 = ((widthPixel * heightPixel) / 8) + 1 + 4;
            }
            // A null bitmap gives a four-byte INFO holding only the header, and BitmapArray is
            // then null.
            if (bitmapArray != null)
            {
                l2 = bitmapArray.Length;
            }
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x6A };
            // UpdateFieldINFO at the end replaces this PD, sizing it from the INFO actually built.
            // The length of the supplied bitmap therefore decides the final PD, not l3.
            this.FieldPD = new byte[] { 0x05, (byte)(l3 >> 8), (byte)l3 };
            byte[] barray = new byte[4 + l2];
            barray[0] = (byte)((ushort)iconProgressiveIndex >> 8);
            barray[1] = (byte)(ushort)iconProgressiveIndex;
            barray[2] = widthPixel;
            barray[3] = heightPixel;
            for (int i = 0; i < l2; i++)
            {
                barray[4 + i] = bitmapArray[i];
            }
            // Assigning through base runs BWIcon's setter, which decodes only the header. This
            // class's setter, which would also copy the bitmap and call UpdateFieldINFO, is not
            // used here.
            base.FieldINFO = barray;
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            // BitmapArray keeps the caller's array reference, while INFO holds its own copy made
            // above. Later changes to the caller's array therefore reach BitmapArray but not INFO.
            this.BitmapArray = bitmapArray;
            this.UpdateFieldINFO();
        }

        /// <summary>
        /// Decodes a received INFO: the header as in BWIcon, then every byte after index 3 into a
        /// new BitmapArray, and finally a refresh of PD and FCS.
        /// </summary>
        [DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // base.FieldINFO runs BWIcon's setter first, which stores the array and already
                // fills the header properties.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] barray = new byte[2];
                    barray[0] = this.FieldINFO[1];
                    barray[1] = this.FieldINFO[0];
                    this.IconProgressiveIndex = (short)BitConverter.ToUInt16(barray, 0);
                    this.WidthPixel = this.FieldINFO[2];
                    this.HeightPixel = this.FieldINFO[3];
                    // With exactly four bytes, BitmapArray becomes an empty array, not null.
                    int l = Math.Max(value.Length - 4, 0);
                    this.BitmapArray = new byte[l];
                    for (int i = 4; i < value.Length; i++)
                    {
                        this.BitmapArray[i - 4] = this.FieldINFO[i];
                    }
                    // Only reached for four or more bytes, so a null or short INFO leaves PD and
                    // FCS as they were.
                    this.UpdateFieldINFO();
                }
            }
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ResponseBWIcon";
        }

        /// <summary>
        /// The copied PD does not last: assigning INFO through this class's setter calls
        /// UpdateFieldINFO on the copy, which recomputes PD from the INFO length.
        /// </summary>
        [DispId(53)]
        new public IMessage Clone()
        {
            ResponseBWIcon m = new ResponseBWIcon();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    /// <summary>
    /// Command form sending an icon, frame type 125. Unlike ResponseBWIcon, its FieldINFO getter
    /// also refreshes PD and FCS.
    /// </summary>
    [Guid("219D24A5-58FE-461c-89E7-74484DDB2678")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteBWIcon : BWIcon, IMessage, IParse
    {
        public ExecuteBWIcon()
            : base()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x6A };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x00 };
            // Runs in the constructor, so a new instance already has a computed FCS, and PD 05 00
            // 04 when INFO is null or shorter than four bytes.
            this.UpdateFieldINFO();
        }

        /// <summary>
        /// Uses the implicit base constructor rather than this(), so the default constructor's
        /// UpdateFieldINFO does not run; Init sets FT, FC and PD itself.
        /// </summary>
        public ExecuteBWIcon(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
        {
            this.Init((short)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Same layout and l3 rule as ResponseBWIcon.Init, but with frame type 125.
        /// </summary>
        [DispId(50)]
        new public void Init(short iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            long l2 = 0;
            long l3 = 0;
            if (((widthPixel * heightPixel) % 8) == 0)
            {
                l3 = ((widthPixel * heightPixel) / 8) + 4;
            }
            else
            {
                l3 = ((widthPixel * heightPixel) / 8) + 1 + 4;
            }
            if (bitmapArray != null)
            {
                l2 = bitmapArray.Length;
            }
            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x6A };
            this.FieldPD = new byte[] { 0x05, (byte)(l3 >> 8), (byte)l3 };
            byte[] barray = new byte[4 + l2];
            barray[0] = (byte)((ushort)iconProgressiveIndex >> 8);
            barray[1] = (byte)(ushort)iconProgressiveIndex;
            barray[2] = widthPixel;
            barray[3] = heightPixel;
            for (int i = 0; i < l2; i++)
            {
                barray[4 + i] = bitmapArray[i];
            }
            // Writing through base bypasses this class's getter and setter, so no refresh happens
            // until UpdateFieldINFO below.
            base.FieldINFO = barray;
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
            this.UpdateFieldINFO();
        }

        /// <summary>
        /// Every read runs UpdateFieldINFO first. That includes each indexed read inside the setter
        /// below and the reads in Clone.
        /// </summary>
        [DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                // This refresh rewrites FieldPD and the FCS, so reading INFO has side effects.
                // FieldPD read after FieldINFO shows the recomputed values.
                this.UpdateFieldINFO();
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] barray = new byte[2];
                    barray[0] = this.FieldINFO[1];
                    barray[1] = this.FieldINFO[0];
                    this.IconProgressiveIndex = (short)BitConverter.ToUInt16(barray, 0);
                    this.WidthPixel = this.FieldINFO[2];
                    this.HeightPixel = this.FieldINFO[3];
                    int l = Math.Max(value.Length - 4, 0);
                    this.BitmapArray = new byte[l];
                    for (int i = 4; i < value.Length; i++)
                    {
                        this.BitmapArray[i - 4] = this.FieldINFO[i];
                    }
                    this.UpdateFieldINFO();
                }
            }
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ExecuteBWIcon";
        }

        /// <summary>
        /// The null check reads this.FieldINFO, which refreshes the source's PD after PD has
        /// already been copied. The copy is refreshed anyway when its INFO is assigned.
        /// </summary>
        [DispId(53)]
        new public IMessage Clone()
        {
            ExecuteBWIcon m = new ExecuteBWIcon();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    /// <summary>
    /// Six-byte header holding the index, width and height, each high byte first. Its members are
    /// virtual, unlike BWIcon's, so subclasses can override them.
    /// </summary>
    [Guid("BC03CA2B-8874-4e72-9705-938F9FD3F441")]
    public class BWIconBig : Message, IMessage, IParse
    {
        [DispId(40)]
        public short IconProgressiveIndex { get; internal set; }
        [DispId(41)]
        public short WidthPixel { get; internal set; }
        [DispId(42)]
        public short HeightPixel { get; internal set; }
        [DispId(43)]
        public byte[] BitmapArray { get; internal set; }

        [DispId(44)]
        public new virtual byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Null or fewer than six bytes: INFO is stored and the earlier values are kept.
                // Example: 00 02 01 00 00 40 gives index 2, width 256 and height 64.
                if (value != null && value.Length >= 6)
                {
                    // One scratch buffer is reused for all three fields, each pair swapped so
                    // BitConverter on a little-endian host reads it high byte first. Widths or
                    // heights of 0x8000 and above become negative shorts.
                    byte[] barray = new byte[2];
                    barray[0] = this.FieldINFO[1];
                    barray[1] = this.FieldINFO[0];
                    this.IconProgressiveIndex = (short)BitConverter.ToUInt16(barray, 0);
                    barray[0] = this.FieldINFO[3];
                    barray[1] = this.FieldINFO[2];
                    this.WidthPixel = (short)BitConverter.ToUInt16(barray, 0);
                    barray[0] = this.FieldINFO[5];
                    barray[1] = this.FieldINFO[4];
                    this.HeightPixel = (short)BitConverter.ToUInt16(barray, 0);
                }
            }
        }

        [DispId(45)]
        new public virtual string ToString()
        {
            return "BWIconBig";
        }

        /// <summary>
        /// This method always creates a BWIconBig, so a subclass needs its own override to clone as
        /// its own type.
        /// </summary>
        [DispId(46)]
        new public virtual IMessage Clone()
        {
            BWIconBig m = new BWIconBig();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }
}
