/*
 * Defines COM-visible message classes that each pack a fixed payload into the byte fields FieldFT,
 * FieldFC, FieldPD and FieldINFO, and unpack it back into typed properties. Each Ask, Response and
 * Execute class sets its frame-type and function-code bytes in its constructor. Init writes the
 * arguments into a fresh INFO array, most significant byte first. A FieldINFO setter that hides
 * the inherited one decodes the same layout whenever enough bytes arrive. Clone builds a new
 * instance through the parameterless constructor, then copies PD and INFO byte by byte, which
 * re-runs the decoding on the copy. ToString and Clone hide the inherited members rather than
 * override them, so callers holding a base-class reference reach the inherited versions.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// An execute frame (type 0x7D, function code 0x80) with four INFO bytes: a device byte, a
    /// 16-bit ModObj stored most significant byte first, and a BrandLine byte.
    /// </summary>
    [Guid("B4F6F8D6-1D15-41c5-A6F1-E463BAF342A3")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteObjectModelEx : ObjectModel, IMessage, IParse
    {
        /// <summary>
        /// Taken from INFO byte 0, either by the FieldINFO setter or directly by Init. The internal
        /// setter means only code in this assembly can change it.
        /// </summary>
        [DispId(50)]
        public byte Device { get; internal set; }

        /// <summary>
        /// Hides the inherited FieldINFO, so every assignment through an ExecuteObjectModelEx
        /// reference also refreshes Device, ModObj and BrandLine. Assignments through a base-class
        /// reference skip this decoding.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // The array is stored first so the reads below see the new bytes. A null array, or
                // one shorter than four bytes, is still stored but leaves the decoded properties
                // as they were.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    this.Device = (byte)this.FieldINFO[0];
                    // ModObj sits in bytes 1 and 2, most significant first. Swapping them gives
                    // BitConverter the order it reads on a little-endian machine: bytes 12 34
                    // become {0x34, 0x12}, which reads as ModObj 0x1234.
                    byte[] b = { (byte)this.FieldINFO[2], (byte)this.FieldINFO[1] };
                    this.ModObj = BitConverter.ToInt16(b, 0);
                    this.BrandLine = (byte)this.FieldINFO[3];
                }
            }
        }

        public ExecuteObjectModelEx()
        {
            // Builds a default execute frame with a zeroed four-byte INFO. The INFO is assigned
            // through base, so this class's decoder does not run and Device keeps its default of 0
            // until Init or the FieldINFO setter is called.
            this.FieldFT = 0x7D;
            byte[] b = { 0x80 };
            this.FieldFC = b;
            // The single PD byte, 4, equals the INFO length set below. Keep the two in step if the
            // layout changes.
            byte[] d = { (byte)4 };
            this.FieldPD = d;
            byte[] e = new byte[4];
            base.FieldINFO = e;
        }

        /// <summary>
        /// The ushort is narrowed to short without a check. For example, 0xABCD becomes -21555, and
        /// Init's ushort cast recovers the same two bytes, AB CD.
        /// </summary>
        public ExecuteObjectModelEx(byte device, ushort modObj, byte brandLine)
            : this()
        {
            this.Init(device, (short)modObj, brandLine);
        }

        /// <summary>
        /// Rebuilds FC, PD and INFO from scratch, but, unlike the constructor, leaves FieldFT as it
        /// is. INFO goes through base, so the three properties are set directly afterwards instead
        /// of being decoded.
        /// </summary>
        [DispId(52)]
        public void Init(byte device, Int16 modObj, byte brandLine)
        {
            byte[] b = { 0x80 };
            this.FieldFC = b;
            byte[] d = { 4 };
            this.FieldPD = d;
            byte[] f = new byte[4];
            f[0] = device;
            // Bytes 1 and 2 carry modObj most significant first, which is the order the setter
            // reverses. For example, -2 (0xFFFE) is written as FF FE.
            f[1] = (byte)(((ushort)modObj) >> 8);
            f[2] = (byte)modObj;
            f[3] = brandLine;
            base.FieldINFO = f;

            this.Device = device;
            this.ModObj = modObj;
            this.BrandLine = brandLine;
        }

        /// <summary>
        /// Because it is hidden with new rather than overridden, this method answers only calls
        /// made on this class's type or through its COM dispatch slot. A call through an object
        /// reference gets the inherited ToString.
        /// </summary>
        [DispId(53)]
        public new string ToString()
        {
            return "ExecuteObjectModelEx";
        }

        /// <summary>
        /// Copies PD and INFO into new arrays, so the clone shares neither buffer with this object.
        /// FT and FC are not copied; they come from the new instance's constructor. A null PD or
        /// INFO stays null on the clone.
        /// </summary>
        [DispId(54)]
        public new IMessage Clone()
        {
            ExecuteObjectModelEx emptyObj = new ExecuteObjectModelEx();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // This assignment goes through this class's setter, so Device, ModObj and BrandLine
            // are decoded again on the copy whenever it has at least four bytes.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }


    /// <summary>
    /// Base for the menu-voice frames, which all use function code 0x75 in the subclasses here. Its
    /// 14-byte INFO holds page, position, a 16-bit function, a 48-bit argument, and 16-bit text and
    /// icon indexes, with every multi-byte value stored most significant byte first.
    /// </summary>
    [Guid("1FA06F29-FD6D-44b6-8C2A-B1018CB0F6FB")]
    public class MenuVoice : Message, IMessage, IParse
    {
        [DispId(40)]
        public byte Page { get; internal set; }

        [DispId(41)]
        public byte Position { get; internal set; }

        [DispId(42)]
        public Int16 Function { get; internal set; }

        /// <summary>
        /// Decoded from INFO bytes 4 to 9 with two zero bytes on top, so on a little-endian machine
        /// a decoded value lies between 0 and 2^48 - 1.
        /// </summary>
        [DispId(43)]
        public Int64 Argument { get; internal set; }

        [DispId(44)]
        public Int16 TextIndex { get; internal set; }

        [DispId(45)]
        public Int16 IconIndex { get; internal set; }

        [DispId(46)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // All 14 bytes are needed. A shorter array is still stored but leaves all six
                // properties at their previous values.
                base.FieldINFO = value;
                if (value != null && value.Length >= 14)
                {
                    this.Page = (byte)this.FieldINFO[0];
                    this.Position = (byte)this.FieldINFO[1];
                    // BitConverter reads only the first two of these eight bytes. The reversed
                    // pair turns the stored bytes 01 02 into Function 0x0102.
                    byte[] b = { (byte)FieldINFO[3], (byte)FieldINFO[2], 0, 0, 0, 0, 0, 0 };
                    this.Function = BitConverter.ToInt16(b, 0);
                    // Bytes 4 to 9 are reversed into the low six positions. For example, the
                    // stored bytes 00 00 01 02 03 04 read as 0x01020304.
                    byte[] d = { FieldINFO[9], FieldINFO[8], FieldINFO[7], FieldINFO[6], FieldINFO[5], FieldINFO[4], 0, 0 };
                    this.Argument = BitConverter.ToInt64(d, 0);
                    byte[] e = { FieldINFO[11], FieldINFO[10], 0, 0 };
                    this.TextIndex = BitConverter.ToInt16(e, 0);
                    byte[] f = { FieldINFO[13], FieldINFO[12], 0, 0 };
                    this.IconIndex = BitConverter.ToInt16(f, 0);

                }
            }
        }

        /// <summary>
        /// Sets no frame fields; each subclass below fills in FT, FC and PD itself.
        /// </summary>
        public MenuVoice()
        {
            
        }

        [DispId(47)]
        public new string ToString()
        {
            return "MenuVoice";
        }

        /// <summary>
        /// MenuVoice's own constructor sets no FT or FC, so the clone holds whatever the base
        /// constructor leaves there, plus independent copies of PD and INFO.
        /// </summary>
        [DispId(48)]
        public new IMessage Clone()            
        {
            MenuVoice emptyObj = new MenuVoice();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // This assignment uses MenuVoice's setter, so all six properties are recomputed when
            // the copy has 14 bytes.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // AskMenuVoice
    [Guid("8A6AE5FE-B244-4d70-B820-F63F74A2BACE")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskMenuVoice : MenuVoice, IMessage, IParse
    {
        /// <summary>
        /// A read request with PD {0}, and this constructor sets no INFO. It shares function code
        /// 0x75 with ResponseMenuVoice and ExecuteMenuVoice; only the frame type tells them apart.
        /// </summary>
        public AskMenuVoice()
        {
            this.FieldFT = 0x7e;      // Read Variable
            byte[] b = { 0x75 };
            this.FieldFC = b;
            byte[] d = { 0 };
            this.FieldPD = d;
        }

        [DispId(50)]
        public new string ToString()
        {
            return "AskMenuVoice";
        }

        /// <summary>
        /// The frame type and function code come from AskMenuVoice's constructor, not from this
        /// instance. Only PD and INFO are copied.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()            
        {
            AskMenuVoice emptyObj = new AskMenuVoice();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // AskMenuVoice declares no FieldINFO of its own, so this resolves to MenuVoice's
            // setter and a 14-byte copy is decoded as well.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ResponseMenuVoice
    [Guid("C339DA2C-A692-4aeb-8D65-9A7901C49DEF")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseMenuVoice : MenuVoice, IMessage, IParse
    {
        /// <summary>
        /// The zeroed 14-byte INFO goes through the decoding setter, so every menu property starts
        /// at 0. The PD's last byte, 14, equals the INFO length.
        /// </summary>
        public ResponseMenuVoice()
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x75 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 14 };
            this.FieldPD = d;
            byte[] e = new byte[14];
            this.FieldINFO = e;
        }

        /// <summary>
        /// The unsigned arguments are narrowed without a check: funct 0xFFFF becomes -1, and an arg
        /// above 2^63 becomes negative. Init writes the same low bits either way.
        /// </summary>
        public ResponseMenuVoice(byte page, byte position, ushort funct, ulong arg, ushort textIndex, ushort iconIndex)
            : this()
        {
            this.Init(page, position, (short)funct, (long)arg, (short)textIndex,(short)iconIndex);
        }

        /// <summary>
        /// Resets FT, FC and PD as well as INFO, so calling Init on a reused instance restores a
        /// complete response frame.
        /// </summary>
        [DispId(50)]
        public void Init(byte page, byte position, Int16 funct, Int64 arg, Int16 textIndex, Int16 iconIndex)
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x75 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 14 };
            this.FieldPD = d;
            byte[] f = new byte[14];
            f[0] = (byte)page;
            f[1] = (byte)position;
            f[2] = (byte)(((ushort)funct) >> 8);
            f[3] = (byte)funct;
            // Only the low 48 bits of arg are written, most significant first. For example,
            // 0x010203040506 becomes the bytes 01 02 03 04 05 06.
            f[4] = (byte)(arg >> 40);
            f[5] = (byte)(arg >> 32);
            f[6] = (byte)(arg >> 24);
            f[7] = (byte)(arg >> 16);
            f[8] = (byte)(arg >> 8);
            f[9] = (byte)arg;
            f[10] = (byte)(((ushort) textIndex) >>8);
            f[11] = (byte)(textIndex);
            f[12] = (byte)(((ushort)iconIndex) >> 8);
            f[13] = (byte)(iconIndex);
            // The setter decodes f here. The assignments below then overwrite those properties
            // with the arguments exactly as passed.
            this.FieldINFO = f;

            this.Page = page;
            this.Position = position;
            this.Function = funct;
            this.Argument = arg;
            this.TextIndex = textIndex;
            this.IconIndex = iconIndex;
        }

        [DispId(51)]
        public new string ToString()
        {
            return "ResponseMenuVoice";
        }

        /// <summary>
        /// Starts from the constructor's zeroed default response, then replaces PD and INFO with
        /// copies. If this object's INFO is null, the clone's INFO becomes null while its
        /// properties keep the zeros decoded by the constructor.
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            ResponseMenuVoice emptyObj = new ResponseMenuVoice();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;
            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ExecuteMenuVoice
[Guid("1493BDA4-9CDA-4620-8D0A-062CE01BCEBC")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteMenuVoice : MenuVoice, IMessage, IParse
    {
        public ExecuteMenuVoice()
        {
            // Uses the same 14-byte layout and PD as ResponseMenuVoice, but with frame type 0x7D.
            // The zeroed INFO decodes to all-zero properties.
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x75 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 14 };
            this.FieldPD = d;
            byte[] e = new byte[14];
            this.FieldINFO = e;

            this.FieldFC = new byte[] { 0x75 };
            this.FieldPD = new byte[] { 5, 0, 14 };
            this.FieldINFO = new byte[14];
        }

        /// <summary>
        /// Applies the same unchecked narrowing as ResponseMenuVoice's constructor. For example,
        /// textIndex 0x8000 becomes -32768 and is written back as 80 00.
        /// </summary>
        public ExecuteMenuVoice(byte page, byte position, ushort funct, ulong arg, ushort textIndex, ushort iconIndex)
            : this()
        {
            this.Init(page, position, (Int16)funct, (Int64)arg, (Int16)textIndex, (Int16)iconIndex);
        }

        /// <summary>
        /// Produces the same bytes as ResponseMenuVoice.Init for the same arguments; only the frame
        /// type differs, 0x7D here.
        /// </summary>
        [DispId(50)]
        public void Init(byte page, byte position, Int16 funct, Int64 arg, Int16 textIndex, Int16 iconIndex)
        {
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x75 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 14 };
            this.FieldPD = d;
            byte[] f = new byte[14];
            f[0] = (byte)page;
            f[1] = (byte)position;
            f[2] = (byte)(((ushort)funct) >> 8);
            f[3] = (byte)funct;
            f[4] = (byte)(arg >> 40);
            f[5] = (byte)(arg >> 32);
            f[6] = (byte)(arg >> 24);
            f[7] = (byte)(arg >> 16);
            f[8] = (byte)(arg >> 8);
            f[9] = (byte)arg;
            // The ushort cast before the shift gives 0x80 for a textIndex of -32768. Each byte
            // cast keeps only the low eight bits of its shifted value.
            f[10] = (byte)(((ushort)textIndex) >> 8);
            f[11] = (byte)(textIndex);
            f[12] = (byte)(((ushort)iconIndex) >> 8);
            f[13] = (byte)(iconIndex);
            this.FieldINFO = f;

            this.Page = page;
            this.Position = position;
            this.Function = funct;
            this.Argument = arg;
            this.TextIndex = textIndex;
            this.IconIndex = iconIndex;
        }

        [DispId(51)]
        public new string ToString()
        {
            return "ExecuteMenuVoice";
        }

        /// <summary>
        /// The new ExecuteMenuVoice brings the execute frame type and function code from its
        /// constructor. PD and INFO are then replaced with copies of this object's arrays.
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            ExecuteMenuVoice emptyObj = new ExecuteMenuVoice();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // Goes through MenuVoice's setter, so a 14-byte copy is decoded into the six menu
            // properties.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }
    // ----------------------

    [Guid("D141C34A-868F-471b-ABFF-3DEE809D8791")]
    public class ID : Message, IMessage, IParse
    {
        /// <summary>
        /// Decoded from the first four INFO bytes, most significant first. The Ex subclasses decode
        /// it again from bytes 1 to 4.
        /// </summary>
        [DispId(40)]
        public uint Id { get; internal set; }

        [DispId(41)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // Four bytes are needed. For example, the stored bytes 00 00 01 2C are reversed to
                // {0x2C, 0x01, 0, 0}, which reads as Id 300.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] b = { this.FieldINFO[3], this.FieldINFO[2], this.FieldINFO[1], this.FieldINFO[0] };
                    this.Id = BitConverter.ToUInt32(b, 0);
                }
            }
        }

        /// <summary>
        /// Sets no frame fields; AskID, ResponseID, ResponseIDEx, ExecuteID and ExecuteIDEx each
        /// set their own.
        /// </summary>
        public ID()
        {

        }

        [DispId(42)]
        public new string ToString()
        {
            return "ID";
        }

        /// <summary>
        /// The copy's INFO is decoded by ID's setter, so the clone's Id matches whenever at least
        /// four bytes were copied.
        /// </summary>
        [DispId(43)]
        public new IMessage Clone()
        {
            ID emptyObj = new ID();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // AskID
    [Guid("E377FF4B-4614-43d3-A60F-11859B0592E5")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskID : ID, IMessage, IParse
    {
        /// <summary>
        /// A request frame with PD {0}, and this constructor sets no INFO. Function code 0x8F is
        /// shared by every ID class here.
        /// </summary>
        public AskID()
        {
            this.FieldFT = 0x7e;      // Read Variable
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 0 };
            this.FieldPD = d;
        }

        [DispId(50)]
        new public string ToString()
        {
            return "AskID";
        }

        /// <summary>
        /// The new AskID keeps its constructor's FT and FC, then receives copies of PD and INFO.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            AskID emptyObj = new AskID();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;
            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // Uses ID's setter, so a copied INFO of four or more bytes is decoded into Id.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ResponseID
    [Guid("82CD45A1-5F7E-4a93-9581-7F1EC71D89E6")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseID : ID, IMessage, IParse
    {
        /// <summary>
        /// The zeroed four-byte INFO passes through ID's setter, so Id is 0 from the start. The
        /// single PD byte, 4, equals the INFO length.
        /// </summary>
        public ResponseID()
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 4 };
            this.FieldPD = d;
            byte[] e = new byte[4];
            this.FieldINFO = e;
        }

        /// <summary>
        /// The uint is reinterpreted as an int: 0x80000000 becomes int.MinValue. Init's shifts and
        /// byte casts still produce 80 00 00 00, and its cast back restores Id 0x80000000.
        /// </summary>
        public ResponseID(uint id)
            : this()
        {
            this.Init((int)id);
        }

        /// <summary>
        /// Writes id most significant byte first. On a negative int the arithmetic right shift only
        /// changes bits that the byte casts discard anyway.
        /// </summary>
        [DispId(50)]
        public void Init(Int32 id)
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 4 };
            this.FieldPD = d;
            byte[] e = 
            { 
                (byte)(id >> 24), 
                (byte)(id >> 16),
                (byte)(id >> 8),
                (byte)id 
            };
            // The setter already decodes Id from these bytes; the assignment below stores the same
            // value.
            this.FieldINFO = e;

            this.Id = (uint)id;

        }

        [DispId(51)]
        public new string ToString()
        {
            return "ResponseID";
        }

        /// <summary>
        /// The clone starts as a zeroed response and then takes copies of PD and INFO. A copy of
        /// four or more bytes is decoded into Id.
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            ResponseID emptyObj = new ResponseID();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ResponseIDEx
    [Guid("0B6C0FCD-5BFD-42f2-B4FB-E81FACEDB11B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseIDEx : ID, IMessage, IParse
    {
        /// <summary>
        /// The device byte at INFO position 0, in front of the four Id bytes.
        /// </summary>
        [DispId(50)]
        public byte Device { get; internal set; }

        /// <summary>
        /// The extended layout: byte 0 is the device, and bytes 1 to 4 hold Id most significant
        /// first, five bytes in all.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // base here is ID's decoding setter, which first reads bytes 0 to 3 as Id. For
                // example, 07 00 00 01 2C briefly gives 0x07000001. The reads below then replace
                // Id with bytes 1 to 4, which gives 300, so the base call must come first.
                base.FieldINFO = value;
                if (value != null && value.Length >= 5)
                {
                    this.Device = (byte)this.FieldINFO[0];
                    byte[] b = { FieldINFO[4], FieldINFO[3], FieldINFO[2], FieldINFO[1]};
                    this.Id = BitConverter.ToUInt32(b, 0);
                }
            }
        }

        /// <summary>
        /// base.FieldINFO reaches ID's setter, not the extended one, so the zeroed five bytes set
        /// Id to 0 while Device keeps its default of 0.
        /// </summary>
        public ResponseIDEx()
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] e = new byte[5];
            base.FieldINFO = e;
        }

        /// <summary>
        /// The uint is reinterpreted as an int as in ResponseID. The byte layout and the final Id
        /// are unaffected.
        /// </summary>
        public ResponseIDEx(byte device, uint id)
            : this()
        {
            this.Init(device, (int)id);
        }

        /// <summary>
        /// base.FieldINFO runs ID's four-byte decoder on f, so Id briefly holds the device byte and
        /// the top three bytes of id. The Device and Id assignments after it are what leave both
        /// values right.
        /// </summary>
        [DispId(52)]
        public void Init(byte device, Int32 id)
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] f = new byte[5];
            f[0] = device;
            f[1] = (byte)(id >> 24);
            f[2] = (byte)(id >> 16);
            f[3] = (byte)(id >> 8);
            f[4] = (byte)id;
            base.FieldINFO = f;
            
            this.Device = device;
            this.Id = (uint)id;

        }

        [DispId(53)]
        public new string ToString()
        {
            return "ResponseIDEx";
        }

        /// <summary>
        /// The clone's INFO goes through ResponseIDEx's own setter, so both Device and Id are
        /// decoded from the five copied bytes.
        /// </summary>
        [DispId(54)]
        new public IMessage Clone()
        {
            ResponseIDEx emptyObj = new ResponseIDEx();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ExecuteID
    [Guid("6806E172-3BF8-4fbc-AC98-B78BD6AFD50A")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteID : ID, IMessage, IParse
    {
        /// <summary>
        /// An execute frame with the four-byte Id layout. The zeroed INFO, decoded by ID's setter,
        /// gives Id 0.
        /// </summary>
        public ExecuteID()
        {
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 4 };
            this.FieldPD = d;
            byte[] e = new byte[4];
            this.FieldINFO = e;
        }

        /// <summary>
        /// The uint is reinterpreted as an int; Init writes the same four bytes either way.
        /// </summary>
        public ExecuteID(uint id) : this()
        {
            this.Init((int)id);
        }

        /// <summary>
        /// Uses the same four-byte, most-significant-first layout as ResponseID.Init, but with
        /// frame type 0x7D.
        /// </summary>
        [DispId(50)]
        public void Init(Int32 id)
        {
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 4 };
            this.FieldPD = d;
            byte[] e = 
            { 
                (byte)(id >> 24), 
                (byte)(id >> 16),
                (byte)(id >> 8),
                (byte)id 
            };
            this.FieldINFO = e;

            this.Id = (uint)id;

        }

        [DispId(51)]
        public new string ToString()
        {
            return "ExecuteID";
        }

        /// <summary>
        /// The new ExecuteID supplies the frame type and code. PD and INFO become independent
        /// copies, and the INFO is decoded by ID's setter.
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            ExecuteID emptyObj = new ExecuteID();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ExecuteIDEx
    [Guid("4FC36170-DE68-4e77-938C-E67FD8728E1E")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteIDEx : ID, IMessage, IParse
    {
        /// <summary>
        /// The device byte from INFO position 0, set either by the setter or directly by Init.
        /// </summary>
        [DispId(50)]
        public byte Device { get; internal set; }

        /// <summary>
        /// The same five-byte device-plus-Id layout as ResponseIDEx.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // ID's setter runs first and reads bytes 0 to 3 as Id. The reads below then
                // overwrite Id from bytes 1 to 4 and set Device, so the order matters.
                base.FieldINFO = value;
                if (value != null && value.Length >= 5)
                {
                    this.Device = (byte)this.FieldINFO[0];
                    byte[] b = { FieldINFO[4], FieldINFO[3], FieldINFO[2], FieldINFO[1] };
                    this.Id = BitConverter.ToUInt32(b, 0);
                }
            }
        }

        /// <summary>
        /// base.FieldINFO goes to ID's four-byte decoder, so the zeroed bytes give Id 0 and Device
        /// stays at its default of 0.
        /// </summary>
        public ExecuteIDEx()
        {
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] e = new byte[5];
            base.FieldINFO = e;
        }

        public ExecuteIDEx(byte device, uint id) : this()
        {
            this.Init(device, (int)id);
        }

        /// <summary>
        /// As in ResponseIDEx, the base assignment leaves Id holding bytes 0 to 3 of f. The direct
        /// Device and Id assignments that follow set the intended values.
        /// </summary>
        [DispId(52)]
        public void Init(byte device, Int32 id)
        {
            this.FieldFT = 0x7d;      // Execute
            byte[] b = { 0x8f };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] f = new byte[5];
            f[0] = device;
            f[1] = (byte)(id >> 24);
            f[2] = (byte)(id >> 16);
            f[3] = (byte)(id >> 8);
            f[4] = (byte)id;
            base.FieldINFO = f;

            this.Device = device;
            this.Id = (uint)id;

        }

        [DispId(53)]
        public new string ToString()
        {
            return "ExecuteIDEx";
        }

        /// <summary>
        /// This class's own setter decodes the copied five bytes into both Device and Id. A shorter
        /// copy sets only what ID's setter can read.
        /// </summary>
        [DispId(54)]
        public new IMessage Clone()
        {
            ExecuteIDEx emptyObj = new ExecuteIDEx();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ----------------------

    [Guid("40F0A3A5-CECE-4611-8538-C7A238304DF9")]
    public class LingGroup : Message, IMessage, IParse
    {

        /// <summary>
        /// INFO byte 0. Version, Release, Build and TotLangNum follow at positions 1 to 4, one byte
        /// each.
        /// </summary>
        [DispId(40)]
        public byte BtLinguisticGroupCode { get; internal set; }

        [DispId(41)]
        public byte Version { get; internal set; }

        [DispId(42)]
        public byte Release { get; internal set; }

        [DispId(43)]
        public byte Build { get; internal set; }

        [DispId(44)]
        public byte TotLangNum { get; internal set; }

        [DispId(45)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // All five fields are single bytes, so no byte-order handling is needed. An array
                // of fewer than five bytes leaves all five properties as they were.
                if (value != null && value.Length >= 5)
                {
                    this.BtLinguisticGroupCode = (byte)this.FieldINFO[0];
                    this.Version = (byte)this.FieldINFO[1];
                    this.Release = (byte)this.FieldINFO[2];
                    this.Build = (byte)this.FieldINFO[3];
                    this.TotLangNum = (byte)this.FieldINFO[4];
                }
            }
        }

        [DispId(46)]
        public new string ToString()
        {
            return "LingGroup";
        }

        /// <summary>
        /// LingGroup's own constructor sets no frame fields, so the clone gets copies of PD and
        /// INFO and whatever FT and FC the base constructor leaves.
        /// </summary>
        [DispId(47)]
        public new IMessage Clone()
        {
            LingGroup emptyObj = new LingGroup();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }

        /// <summary>
        /// Sets no frame fields; AskLingGroup and ResponseLingGroup set their own.
        /// </summary>
        public LingGroup()
        {
        }
    }

    // AskLingGroup
    [Guid("27663BA0-CBDA-4b19-9BAB-B1EB0E5E18AC")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskLingGroup : LingGroup, IMessage, IParse
    {
        /// <summary>
        /// A request frame with function code 0x62 and PD {0}; this constructor sets no INFO.
        /// </summary>
        public AskLingGroup()
        {
            this.FieldFT = 0x7e;      // Read Variable
            byte[] b = { 0x62 };
            this.FieldFC = b;
            byte[] d = { 0 };
            this.FieldPD = d;
        }

        [DispId(50)]
        public new string ToString()
        {
            return "AskLingGroup";
        }

        /// <summary>
        /// The new AskLingGroup supplies the frame type and code, and PD and INFO are copied into
        /// fresh arrays.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()            
        {
            AskLingGroup emptyObj = new AskLingGroup();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }

    // ResponseLingGroup
    [Guid("AC7DD7E7-90F9-4b18-A1B5-1E243ACB76A0")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseLingGroup : LingGroup, IMessage, IParse
    {
        /// <summary>
        /// base.FieldINFO here is LingGroup's decoding setter, so the five properties are set there
        /// and then again by the identical reads below.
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
                if (value != null && value.Length >= 5)
                {
                    this.BtLinguisticGroupCode = (byte)this.FieldINFO[0];
                    this.Version = (byte)this.FieldINFO[1];
                    this.Release = (byte)this.FieldINFO[2];
                    this.Build = (byte)this.FieldINFO[3];
                    this.TotLangNum = (byte)this.FieldINFO[4];
                }
            }
        }

        /// <summary>
        /// base.FieldINFO reaches LingGroup's setter, which decodes the zeroed bytes, so every
        /// property starts at 0.
        /// </summary>
        public ResponseLingGroup()
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x62 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] e = new byte[5];
            base.FieldINFO = e;
        }

        /// <summary>
        /// Passes the five bytes straight through; no narrowing is needed because every field is a
        /// single byte.
        /// </summary>
        public ResponseLingGroup(byte btLinguisticGroupCode, byte version, byte release, byte build, byte totLangNum)
            : this()
        {
            this.Init(btLinguisticGroupCode, version, release, build, totLangNum);
        }
        /// <summary>
        /// Writes the five bytes in property order and resets FT, FC and PD, so a reused instance
        /// becomes a complete response frame.
        /// </summary>
        [DispId(51)]
        public void Init (byte btLinguisticGroupCode, byte version, byte release, byte build, byte totLangNum)
        {
            this.FieldFT = 0x7f;      // Response
            byte[] b = { 0x62 };
            this.FieldFC = b;
            byte[] d = { 5, 0, 5 };
            this.FieldPD = d;
            byte[] f = new byte[5];
            f[0] = btLinguisticGroupCode;
            f[1] = version;
            f[2] = release;
            f[3] = build;
            f[4] = totLangNum;
            base.FieldINFO = f;

            this.BtLinguisticGroupCode = btLinguisticGroupCode;
            this.Version = version;
            this.Release = release;
            this.Build = build;
            this.TotLangNum= totLangNum;
        }

        [DispId(52)]
        public new string ToString()
        {
            return "ResponseLingGroup";
        }

        /// <summary>
        /// The clone starts as a zeroed response, then takes copies of PD and INFO.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()            
        {
            ResponseLingGroup emptyObj = new ResponseLingGroup();
            byte[] b = null;
            int index;
            if (this.FieldPD != null)
            {
                b = new byte[this.FieldPD.Length];
                for (index = 0; index < this.FieldPD.Length; index++)
                    b[index] = this.FieldPD[index];
            }
            emptyObj.FieldPD = b;

            byte[] c = null;
            if (this.FieldINFO != null)
            {
                c = new byte[this.FieldINFO.Length];
                for (index = 0; index < this.FieldINFO.Length; index++)
                    c[index] = this.FieldINFO[index];
            }
            // Goes through ResponseLingGroup's setter, so five or more copied bytes are decoded
            // into the five properties.
            emptyObj.FieldINFO = c;

            return (IMessage)emptyObj;
        }
    }
}
