/*
 * Builds and parses byte frames for icon transfers (gray, big gray and YCbCr 4:2:2 colour) and
 * end-of-configuration messages, each made of a type byte FT, a code byte FC, a PD block and an
 * INFO payload held by the Message base. The Execute classes stamp FT 125, the Ask classes 126 and
 * the Response classes 127 in their constructors, together with a per-family FC. Init methods
 * encode index, size and bitmap into INFO, and write PD as the value 5 followed by a big-endian
 * 16-bit length computed from the dimensions. The FieldINFO setters work the other way, decoding a
 * received INFO back into the typed properties. Clone rebuilds a message from its default
 * constructor plus byte copies of PD and INFO, so the setters re-derive the properties on the
 * copy.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Gray icon message with one-byte width and height: FT 125, FC 107, INFO holding a big-endian
    /// 16-bit index, width, height, then one byte per pixel. AutoDual makes COM generate a dual
    /// class interface from the public members, so the DispId values fix the dispatch numbers COM
    /// clients bind to, and renumbering them changes that interface.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("4CDE046B-FE86-4dcf-A068-A3C8A8DABA51")]
    public class ExecuteGrayIcon : GrayIcon, IMessage, IParse
    {
        /// <summary>
        /// Default class constructor. Initializes FieldFT, FieldFC, FieldPD
        /// </summary>
        public ExecuteGrayIcon()
            : base()
        {
            FieldFT = (byte)125;                    // 0x7D
            FieldFC = new byte[] { 107 };           // 0x6B 
            // PD starts as 5 followed by a zero length; in this class only Init writes the real
            // length, the INFO setter leaves PD alone.
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
        }

        /// <summary>
        /// Constructor with parameters
        /// </summary>
        /// <param name="iconProgressiveIndex">The progressive index of icon</param>
        /// <param name="widthPixel">The icon's width</param>
        /// <param name="heightPixel">The icon's height</param>
        /// <param name="bitmapArray">The icon's bitmap</param>
        public ExecuteGrayIcon(UInt16 iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            // The cast keeps the 16-bit pattern in the default unchecked context, so 65535 becomes
            // -1 and is still encoded as 0xFF, 0xFF.
            this.Init((Int16)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Initializes ExecuteGrayIcon. Including its fields
        /// </summary>
        /// <param name="iconProgressiveIndex">The progressive index of icon</param>
        /// <param name="widthPixel">The icon's width</param>
        /// <param name="heightPixel">The icon's height</param>
        /// <param name="bitmapArray">The icon's bitmap</param>
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            long bitmapByte = 0;
            // The length counts the four header bytes plus one byte per pixel, taken from the
            // dimensions, not from bitmapArray; 32 by 16 gives 512 + 4 = 516 = 0x0204. With byte
            // inputs the largest value is 255 * 255 + 4 = 65029, which fits the two PD bytes.
            long messageLenghtByte = (long)widthPixel * (long)heightPixel + 4;

            // A null bitmap leaves bitmapByte at 0, so INFO holds only the four header bytes and
            // the copy loop does not run.
            if (bitmapArray != null)
                bitmapByte = bitmapArray.Length;
            
            // Init re-stamps FT and FC, so after any call to it the type and code bytes hold these
            // values whatever they held before.
            FieldFT = (byte)125;		// 0x7D

            FieldFC = new byte[] { 107 };	// 0x6B


            FieldPD = new byte[] { 5, 0x00, 0x00 };
            // Length goes high byte first: 516 gives PD = 5, 0x02, 0x04.
            FieldPD[1] = (byte)(messageLenghtByte >> 8);
            FieldPD[2] = (byte)(messageLenghtByte);


            // Assigning the new array runs this class's FieldINFO setter while it is still all
            // zeros, so it sets the index, width and height to 0 and BitmapArray to a zero array;
            // the byte writes below go through the getter and do not re-run the setter.
            FieldINFO = new byte[4 + bitmapByte];
            // Index is written big-endian: 258 gives 0x01, 0x02.
            FieldINFO[0] = (byte)(iconProgressiveIndex >> 8);
            FieldINFO[1] = (byte)(iconProgressiveIndex);
            FieldINFO[2] = (byte)widthPixel;
            FieldINFO[3] = (byte)heightPixel;
            // The loop bound comes from bitmapArray's own length, so a bitmap longer or shorter
            // than width times height is copied as is.
            for (int i = 0; i < bitmapByte; i++)
                FieldINFO[4 + i] = bitmapArray[i];

            // These assignments replace the zeros the setter derived from the empty array.
            // BitmapArray keeps the caller's array reference, so later changes by the caller show
            // through it, while the bytes in INFO sit in the separate array built above.
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
        }

        /// <summary>
        /// Gets and sets the message's field INFO.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            // Receiving side: the whole array goes to the base first and the header is then read
            // back through the getter.
            set
            {
                base.FieldINFO = value;
                // Null or arrays under four bytes are stored but leave IconProgressiveIndex,
                // WidthPixel, HeightPixel and BitmapArray as they were.
                if (value != null && value.Length >= 4)
                {
                    byte[] tmpArray = new byte[2];

                    // The two bytes are swapped because BitConverter reads in machine byte order;
                    // on a little-endian machine this decodes INFO[0..1] as big-endian, so 0x01,
                    // 0x02 gives 258.
                    tmpArray = new byte[] { FieldINFO[1], FieldINFO[0] };
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    this.WidthPixel = FieldINFO[2];
                    this.HeightPixel = FieldINFO[3];

                    // BitmapArray gets a fresh copy of every byte after the header; an INFO of
                    // exactly four bytes yields an empty array, not null.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        this.BitmapArray[i - 4] = FieldINFO[i];
                }
            }
        }

        /// <summary>
        /// new hides rather than overrides, so this text is returned only when the static type of
        /// the reference is this class; through a base-typed reference the inherited ToString runs.
        /// </summary>
        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ExecuteGrayIcon";
            return messageDescription;
        }

        /// <summary>
        /// The copy starts from the default constructor, so FT and FC come from there, not from
        /// this instance; PD and INFO are copied byte by byte so the clone shares no array with the
        /// original.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteGrayIcon msg = new ExecuteGrayIcon();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            // A null PD stays null on the clone rather than falling back to the constructor's
            // default.
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            // Assigning INFO through this class's setter re-derives the index, size and
            // BitmapArray on the clone from the copied bytes.
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Shared base for the big gray icon messages, with 16-bit width and height. It has no
    /// constructor, so FT, FC and PD keep whatever Message sets until a subclass stamps them; the
    /// properties can only be set inside this assembly, by the INFO setter or an Init.
    /// </summary>
    [Guid("8630F68F-89A0-497c-9301-AE8648563A03")]
    public class GrayIconBig : Message, IMessage, IParse
    {
        [DispId(40)]
        public Int16 IconProgressiveIndex
        {
            get;
            internal set;
        }

        [DispId(41)]
        public Int16 WidthPixel
        {
            get;
            internal set;
        }

        [DispId(42)]
        public Int16 HeightPixel
        {
            get;
            internal set;
        }

        [DispId(43)]
        public byte[] BitmapArray
        {
            get;
            internal set;
        }

        /// <summary>
        /// Decodes only the six-byte header; this version never fills BitmapArray, which the
        /// subclasses that hide FieldINFO do.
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
                // Null or fewer than six bytes leaves the three properties unchanged.
                if (value != null && value.Length >= 6)
                {
                    byte[] tmpArray = new byte[2];
                        
                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    // Width and height are big-endian like the index: 0x01, 0x2C gives 300.
                    tmpArray = new Byte[] { FieldINFO[3], FieldINFO[2] };
                    this.WidthPixel = BitConverter.ToInt16(tmpArray, 0);

                    tmpArray = new Byte[] { FieldINFO[5], FieldINFO[4] };
                    this.HeightPixel = BitConverter.ToInt16(tmpArray, 0);
                }
            }
        }

        [DispId(45)]
        public new string ToString()
        {
            string messageDescription = "GrayIconBig";
            return messageDescription;
        }

        /// <summary>
        /// Clones as a plain GrayIconBig, so FT and FC come from Message's defaults, not from this
        /// instance.
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            GrayIconBig msg = new GrayIconBig();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }

    }

    /// <summary>
    /// Ask form of the big gray icon: FT 126, FC 111, PD a single zero and no INFO. It inherits
    /// GrayIconBig's setter, so a later INFO of six or more bytes fills the index, width and height
    /// but not BitmapArray.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("878829E0-FF75-42a5-8E92-A371241155BD")]
    public class AskGrayIconBig : GrayIconBig, IMessage, IParse
    {
        public AskGrayIconBig()
            : base()
        {
            FieldFT = (byte)126;                    // 0x7E
            FieldFC = new byte[] { 111 };           // 0x6F
            FieldPD = new byte[1] { 0 };

        }

        [DispId(50)]
        public new string ToString()
        {
            string messageDescription = "AskGrayIconBig";
            return messageDescription;
        }

        /// <summary>
        /// FT, FC come from the constructor; PD and INFO are byte copies, INFO decoded by the
        /// inherited setter.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            AskGrayIconBig msg = new AskGrayIconBig();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Response form of the big gray icon: FT 127, FC 111, INFO with a six-byte header of
    /// big-endian 16-bit index, width and height, then the bitmap.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("F4E8B073-291E-42cc-85EC-77F6381D205B")]
    public class ResponseGrayIconBig : GrayIconBig, IMessage, IParse
    {
        public ResponseGrayIconBig()
            :base()
        {
            FieldFT = (byte)127;
            FieldFC = new byte[] { 111 };
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
        }

        /// <summary>
        /// The ushort arguments are cast to Int16 keeping their bit pattern, so widths above 32767
        /// arrive negative in Init.
        /// </summary>
        public ResponseGrayIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            long bitmapByte = 0;
            // Six header bytes plus one per pixel: 64 by 48 gives 3072 + 6 = 3078 = 0x0C06, so PD
            // becomes 5, 0x0C, 0x06. Only the low 16 bits reach PD; 256 by 256 gives 65542,
            // written as 0x00, 0x06.
            long messageLenghtByte = (long)widthPixel * (long)heightPixel + 6;

            if (bitmapArray != null)
                bitmapByte = bitmapArray.Length;
            
            FieldFT = (byte)127;		// 0x7F

            FieldFC = new byte[] { 111 };	// 0x6F


            FieldPD = new byte[] { 5, 0x00, 0x00 };
            FieldPD[1] = (byte)(messageLenghtByte >> 8);
            FieldPD[2] = (byte)(messageLenghtByte);


            // This class hides FieldINFO, so this assignment runs its setter on an all-zero array,
            // setting the properties to zero; the explicit assignments at the end restore the real
            // values.
            FieldINFO = new byte[6 + bitmapByte];
            FieldINFO[0] = (byte)(iconProgressiveIndex >> 8);
            FieldINFO[1] = (byte)(iconProgressiveIndex);
            // Each 16-bit value is written high byte first; a width of 300 gives 0x01, 0x2C.
            FieldINFO[2] = (byte)(widthPixel >> 8);
            FieldINFO[3] = (byte)widthPixel;
            FieldINFO[4] = (byte)(heightPixel >> 8);
            FieldINFO[5] = (byte)(heightPixel);

            for (int i = 0; i < bitmapByte; i++)
                FieldINFO[6 + i] = bitmapArray[i];

            // BitmapArray keeps the caller's array reference, while INFO holds its own copy of the
            // bytes.
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;

        }

        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Same six-byte big-endian header as the base setter, but it also copies the
                // remaining bytes into BitmapArray.
                if (value != null && value.Length >= 6)
                {
                    byte[] tmpArray = new byte[2];

                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    tmpArray = new Byte[] { FieldINFO[3], FieldINFO[2] };
                    this.WidthPixel = BitConverter.ToInt16(tmpArray, 0);

                    tmpArray = new Byte[] { FieldINFO[5], FieldINFO[4] };
                    this.HeightPixel = BitConverter.ToInt16(tmpArray, 0);

                    // Exactly six bytes gives an empty BitmapArray, not null.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 6];
                    for (int i = 6; i < FieldINFO.Length; i++)
                        this.BitmapArray[i - 6] = FieldINFO[i];
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ResponseGrayIconBig";
            return messageDescription;
        }

        /// <summary>
        /// The default constructor supplies FT 127 and FC 111; the INFO setter rebuilds the
        /// properties on the copy.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ResponseGrayIconBig msg = new ResponseGrayIconBig();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Execute form of the big gray icon: FT 125, FC 111, with the same six-byte header layout and
    /// length rule as ResponseGrayIconBig.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("90F703BB-E7FA-4a5e-8DF5-2E1F4527A6E5")]
    public class ExecuteGrayIconBig : GrayIconBig, IMessage, IParse
    {
        public ExecuteGrayIconBig()
            : base()
        {
            FieldFT = (byte)125;                    // 0x7D
            FieldFC = new byte[] { 111 };           // 0x6F
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
        }

        /// <summary>
        /// Casts keep the 16-bit patterns, as in the Response constructor.
        /// </summary>
        public ExecuteGrayIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            long bitmapByte = 0;
            // Six header bytes plus one per pixel; 100 by 50 gives 5006 = 0x138E, so PD becomes 5,
            // 0x13, 0x8E.
            long messageLenghtByte = (long)widthPixel * (long)heightPixel + 6;

            if (bitmapArray != null)
                bitmapByte = bitmapArray.Length;
            
            FieldFT = (byte)125;        // 0x7D

            FieldFC = new byte[] { 111 };      // 0x6F


            FieldPD = new byte[] { 5, 0x00, 0x00 };
            FieldPD[1] = (byte)(messageLenghtByte >> 8);
            FieldPD[2] = (byte)(messageLenghtByte);


            // The setter runs on the zero array first; the trailing assignments overwrite what it
            // derived.
            FieldINFO = new byte[6 + bitmapByte];
            FieldINFO[0] = (byte)(iconProgressiveIndex >> 8);
            FieldINFO[1] = (byte)(iconProgressiveIndex);
            FieldINFO[2] = (byte)(widthPixel >> 8);
            FieldINFO[3] = (byte)widthPixel;
            FieldINFO[4] = (byte)(heightPixel >> 8);
            FieldINFO[5] = (byte)(heightPixel);


            for (int i = 0; i < bitmapByte; i++)
                FieldINFO[6 + i] = bitmapArray[i];

            // BitmapArray keeps the caller's reference; INFO holds its own copy.
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;

        }

        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Null or fewer than six bytes leaves every decoded property unchanged.
                if (value != null && value.Length >= 6)
                {
                    byte[] tmpArray = new byte[2];

                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    tmpArray = new Byte[] { FieldINFO[3], FieldINFO[2] };
                    this.WidthPixel = BitConverter.ToInt16(tmpArray, 0);

                    tmpArray = new Byte[] { FieldINFO[5], FieldINFO[4] };
                    this.HeightPixel = BitConverter.ToInt16(tmpArray, 0);

                    // Everything after the six-byte header becomes BitmapArray, copied into a new
                    // array.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 6];
                    for (int i = 6; i < FieldINFO.Length; i++)
                        this.BitmapArray[i - 6] = FieldINFO[i];
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ExecuteGrayIconBig";
            return messageDescription;
        }

        /// <summary>
        /// FT and FC come from the constructor, PD and INFO are byte copies.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteGrayIconBig msg = new ExecuteGrayIconBig();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }
    
    /// <summary>
    /// Base for the end-of-configuration messages; it decodes nothing from INFO and adds only the
    /// name text and cloning.
    /// </summary>
    [Guid("97C6D481-EA33-4252-BD23-930C7889ABD6")]
    public class EndOfCfg : Message, IMessage, IParse
    {
        [DispId(40)]
        public new string ToString()
        {
            string messageDescription = "EndOfCfg";
            return messageDescription;
        }

        /// <summary>
        /// Clones as a plain EndOfCfg, so FT and FC come from Message's defaults.
        /// </summary>
        [DispId(41)]
        public new IMessage Clone()
        {
            EndOfCfg msg = new EndOfCfg();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// FT 125, FC 4, PD a single zero and no INFO payload.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("0BC9AD91-74AD-4fe9-A514-A2E84CFD1471")]
    public class ExecuteEndOfCfg : EndOfCfg, IMessage, IParse
    {
        public ExecuteEndOfCfg()
            : base()
        {
            FieldFT = (byte)125; // 0x7D

            FieldFC = new byte[] { 4 }; // 0x04

            FieldPD = new byte[] { 0 };
        }

        [DispId(50)]
        public new string ToString()
        {
            string messageDescription = "ExecuteEndOfCfg";
            return messageDescription;
        }

        /// <summary>
        /// The constructor restores FT, FC and PD; PD is then overwritten by the copy.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            ExecuteEndOfCfg msg = new ExecuteEndOfCfg();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// End-of-configuration variant carrying a payload: FT 125, FC 4, PD a single 1 and INFO
    /// defaulting to one zero byte.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("F3D27BC1-3B95-4a7b-B803-C4F4DD6FBE27")]
    public class ExecuteEndOfCfgEx : EndOfCfg, IMessage, IParse
    {
        /// <summary>
        /// Hides the base property but only forwards to it; nothing is decoded from the bytes.
        /// </summary>
        [DispId(50)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
            }
        }

        public ExecuteEndOfCfgEx()
            : base()
        {
            FieldFT = (byte)125; // 0x7D

            FieldFC = new byte[] { 4 }; // 0x04

            FieldPD = new byte[] { 1 };

            FieldINFO = new byte[] { 0 };
        }

        /// <summary>
        /// this() runs first, so the defaults are set before Init replaces INFO.
        /// </summary>
        public ExecuteEndOfCfgEx(byte[] info)
            : this()
        {
            this.Init(ref info);
        }

        /// <summary>
        /// Passes the caller's array to the base setter without copying it here and without a
        /// length check; null goes through as is. FT, FC and PD keep the constructor's values.
        /// </summary>
        [DispId(51)]
        public void Init(ref byte[] info)
        {
            FieldINFO = info;
        }

        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ExecuteEndOfCfgEx";
            return messageDescription;
        }

        /// <summary>
        /// The default constructor supplies FT, FC and the one-byte INFO, which the copied INFO
        /// then replaces.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteEndOfCfgEx msg = new ExecuteEndOfCfgEx();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Base for the YCbCr 4:2:2 colour icon messages, with one-byte width and height and a 16-bit
    /// index; the empty constructor leaves FT, FC and PD to Message.
    /// </summary>
    [Guid("8076319E-50E8-45bf-BE2C-651BB9E48D38")]
    public class ColorIconYCbCr422 : Message, IMessage, IParse
    {
        public ColorIconYCbCr422()
            : base()
        {
        }

        [DispId(40)]
        public Int16 IconProgressiveIndex
        {
            get;
            internal set;
        }

        [DispId(41)]
        public byte WidthPixel
        {
            get;
            internal set;
        }

        [DispId(42)]
        public byte HeightPixel
        {
            get;
            internal set;
        }

        [DispId(43)]
        public byte[] BitmapArray
        {
            get;
            internal set;
        }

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
                // Decodes the four-byte header: big-endian index, then width and height as single
                // bytes; it never fills BitmapArray. Null or shorter input leaves the properties
                // unchanged.
                if (value != null && value.Length >= 4)
                {
                    byte[] tmpArray = new byte[2];

                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    this.WidthPixel = FieldINFO[2];

                    this.HeightPixel = FieldINFO[3];
                }
            }
        }

        [DispId(45)]
        public new string ToString()
        {
            string messageDescription = "ColorIconYCbCr422";
            return messageDescription;
        }

        /// <summary>
        /// Clones as a plain ColorIconYCbCr422, so FT and FC come from Message's defaults.
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            ColorIconYCbCr422 msg = new ColorIconYCbCr422();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }

    }

    /// <summary>
    /// Ask form of the colour icon: FT 126, FC 109, PD a single zero and no INFO.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("951212A5-564D-446d-B04F-748D1D50F4C1")]
    public class AskColorIconYCbCr422 : ColorIconYCbCr422, IMessage, IParse
    {
        public AskColorIconYCbCr422()
            : base()
        {
            FieldFT = (byte)126;                    // 0x7E
            FieldFC = new byte[] { 109 };           // 0x6D
            FieldPD = new byte[1] { 0 };

        }

        [DispId(50)]
        public new string ToString()
        {
            string messageDescription = "AskColorIconYCbCr422";
            return messageDescription;
        }

        /// <summary>
        /// PD and INFO are byte copies on top of the constructor's FT and FC.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            AskColorIconYCbCr422 msg = new AskColorIconYCbCr422();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Ask variant that carries a one-byte index: FT 126, FC 109, PD 1. Neither constructor names
    /// base(), but C# still calls the parameterless base constructor first.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("531D560A-BE18-4015-90C1-E2ACA4497266")]
    public class AskColorIconYCbCr422Ex : ColorIconYCbCr422, IMessage, IParse
    {
        public AskColorIconYCbCr422Ex()
        {
            FieldFT = (byte)126;                    // 0x7E
            FieldFC = new byte[] { 109 };           // 0x6D
            FieldPD = new byte[1] { 1 };            // Message lenght

        }

        public AskColorIconYCbCr422Ex(Int16 index)
        {
            FieldFT = (byte)126;                    // 0x7E
            FieldFC = new byte[] { 109 };           // 0x6D
            FieldPD = new byte[1] { 1 };            // Message lenght

            const int messageLength = 1;
            byte[] info = new byte[messageLength];
            // Only the low byte of the index is sent: 300 gives 44.
            info[0] = (byte)index;
            FieldINFO = info;

            // One byte is under the inherited setter's four-byte threshold, so the index is not
            // decoded from INFO and is assigned directly here.
            IconProgressiveIndex = index;
        }

        [DispId(50)]
        public new string ToString()
        {
            string messageDescription = "AskColorIconYCbCr422Ex";
            return messageDescription;
        }

        /// <summary>
        /// Built from the parameterless constructor, then PD and INFO are copied byte by byte.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            AskColorIconYCbCr422Ex msg = new AskColorIconYCbCr422Ex();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Response form of the colour icon: FT 127, FC 109, four-byte header then two bytes per pixel.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("9AFD692B-3488-4cdf-882C-254514C271A5")]
    public class ResponseColorIconYCbCr422 : ColorIconYCbCr422, IMessage, IParse
    {
        public ResponseColorIconYCbCr422()
            : base()
        {
            FieldFT = (byte)127;
            FieldFC = new byte[] { 109 };
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
        }

        /// <summary>
        /// The index is cast keeping its bit pattern; width and height are already bytes.
        /// </summary>
        public ResponseColorIconYCbCr422(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Unlike the gray Init methods, this one does not re-stamp FT and FC, which keep whatever
        /// the instance holds.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            long bitmapByte = 0;
            // Two bytes per pixel plus the four header bytes: 32 by 32 gives 2048 + 4 = 2052 =
            // 0x0804, so PD becomes 5, 0x08, 0x04. The largest value, 255 * 255 * 2 + 4 = 130054,
            // exceeds 16 bits, and only its low 16 bits reach PD.
            long messageLenghtByte = (long)widthPixel * (long)heightPixel * 2 + 4;

            if (bitmapArray != null)
                bitmapByte = bitmapArray.Length;
            
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
            FieldPD[1] = (byte)(messageLenghtByte >> 8);
            FieldPD[2] = (byte)(messageLenghtByte);


            // The setter runs on the zero array and sets the properties to zero; the assignments
            // at the end restore them.
            FieldINFO = new byte[4 + bitmapByte];
            FieldINFO[0] = (byte)(iconProgressiveIndex >> 8);
            FieldINFO[1] = (byte)(iconProgressiveIndex);
            FieldINFO[2] = widthPixel;
            FieldINFO[3] = heightPixel;

            for (int i = 0; i < bitmapByte; i++)
                FieldINFO[4 + i] = bitmapArray[i];

            // BitmapArray keeps the caller's reference; INFO holds its own copy.
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
        }

        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Null or fewer than four bytes leaves every decoded property unchanged; this
                // setter does not touch PD.
                if (value != null && value.Length >= 4)
                {
                    byte[] tmpArray = new byte[2];

                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    // Reading as UInt16 and casting unchecked yields the same bits as ToInt16:
                    // 0xFF, 0xFF gives 65535, stored as -1.
                    this.IconProgressiveIndex = unchecked((Int16)BitConverter.ToUInt16(tmpArray, 0));

                    this.WidthPixel = FieldINFO[2];

                    this.HeightPixel = FieldINFO[3];

                    // Everything after the four-byte header is copied into a new BitmapArray;
                    // exactly four bytes gives an empty array.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        this.BitmapArray[i - 4] = FieldINFO[i];
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ResponseColorIconYCbCr422";
            return messageDescription;
        }

        /// <summary>
        /// The default constructor supplies FT 127 and FC 109; the INFO setter decodes the copy.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ResponseColorIconYCbCr422 msg = new ResponseColorIconYCbCr422();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }

    /// <summary>
    /// Execute form of the colour icon: FT 125, FC 109. Its INFO setter also rebuilds PD from the
    /// decoded width and height, so PD follows the INFO header.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), Guid("A7A428D8-060D-46ba-8E1C-769DAAD5D440")]
    public class ExecuteColorIconYCbCr422 : ColorIconYCbCr422, IMessage, IParse
    {
        public ExecuteColorIconYCbCr422()
            : base()
        {
            FieldFT = (byte)125;                    // 0x7D
            FieldFC = new byte[] { 109 };           // 0x6D
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
        }

        /// <summary>
        /// The index cast keeps its bit pattern; width and height pass through unchanged.
        /// </summary>
        public ExecuteColorIconYCbCr422(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            long bitmapByte = 0;
            // Same rule as the Response form: 32 by 32 gives 2052, written as 0x08, 0x04.
            long messageLenghtByte = (long)widthPixel * (long)heightPixel * 2 + 4;

            if (bitmapArray != null)
                bitmapByte = bitmapArray.Length;
            
            FieldPD = new byte[3] { 5, 0x00, 0x00 };
            FieldPD[1] = (byte)(messageLenghtByte >> 8);
            FieldPD[2] = (byte)(messageLenghtByte);


            // This class's setter runs on the zero array and, with width and height 0, rewrites PD
            // to 5, 0, 4, discarding the PD computed above; that is why PD is written again after
            // the payload is filled.
            FieldINFO = new byte[4 + bitmapByte];
            FieldINFO[0] = (byte)(iconProgressiveIndex >> 8);
            FieldINFO[1] = (byte)(iconProgressiveIndex);
            FieldINFO[2] = (byte)widthPixel;
            FieldINFO[3] = (byte)heightPixel;
            for (int i = 0; i < bitmapByte; i++)
                FieldINFO[4 + i] = bitmapArray[i];
            // Restores the length from the arguments after the setter reset it; without this line
            // PD would hold 5, 0, 4 for every icon built by Init.
            FieldPD = new byte[3] { 5, (byte)(messageLenghtByte >> 8), (byte)(messageLenghtByte) };

            // The setter left zeros here; BitmapArray keeps the caller's reference while INFO
            // holds a copy.
            this.IconProgressiveIndex = iconProgressiveIndex;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
        }

        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] tmpArray = new byte[2];

                    tmpArray = new Byte[] { FieldINFO[1], FieldINFO[0] };
                    // Same swap-then-convert decoding as the other setters, so 0x01, 0x02 gives
                    // 258 on a little-endian machine.
                    this.IconProgressiveIndex = BitConverter.ToInt16(tmpArray, 0);

                    this.WidthPixel = FieldINFO[2];

                    this.HeightPixel = FieldINFO[3];

                    // Exactly four bytes gives an empty BitmapArray; the PD rebuild below uses the
                    // header size, not this array's length.
                    this.BitmapArray = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        this.BitmapArray[i - 4] = FieldINFO[i];

                    // Message lenght must change
                    uint messageLenght = Convert.ToUInt16(WidthPixel * HeightPixel * 2 + 4);

                    // PD is rebuilt from the decoded header: 16 by 8 gives 16 * 8 * 2 + 4 = 260 =
                    // 0x0104, so PD becomes 5, 0x01, 0x04. Convert.ToUInt16 throws
                    // OverflowException when the sum exceeds 65535, for example 200 by 200 gives
                    // 80004.
                    FieldPD = new byte[3];
                    FieldPD[0x02] = (byte)messageLenght;
                    FieldPD[0x01] = (byte)(messageLenght >> 8);
                    FieldPD[0x00] = 5;
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            string messageDescription = "ExecuteColorIconYCbCr422";
            return messageDescription;
        }

        /// <summary>
        /// PD is copied first, but the INFO assignment re-runs the setter, which rebuilds PD from
        /// the copied width and height, so the clone's PD follows its INFO header rather than the
        /// original PD bytes.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteColorIconYCbCr422 msg = new ExecuteColorIconYCbCr422();

            byte[] fieldPD = null;
            if (FieldPD != null)
            {
                fieldPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                    fieldPD[i] = FieldPD[i];
            }
            msg.FieldPD = fieldPD;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                    fieldINFO[i] = FieldINFO[i];
            }
            msg.FieldINFO = fieldINFO;

            return msg;
        }
    }
}
