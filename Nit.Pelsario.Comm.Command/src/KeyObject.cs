/*
 * Builds and decodes the ask, response and execute messages for command code 139, on top of the
 * Message frame of FT, FC, PD, INFO and a two-byte FCS. Constructors and Init assign FT, FC, PD
 * and INFO through Message's setters, and each of those setters recomputes the FCS, so the last
 * assignment leaves it matching the frame. INFO forwards to the virtual FieldINFO, whose overrides
 * here decode Progr, KOCode and, in the Ex response and execute forms, Device and ConnDev from the
 * INFO bytes. KOCode travels high byte first. Clone copies PD and INFO into a fresh instance of
 * the same class, so the decoded properties are rebuilt by that same parsing path.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Base of every form below; its own constructor sets none of FT, FC or PD, so a bare instance
    /// has FT 0 and null arrays until they are assigned.
    /// </summary>
    [Guid("0AC104DF-BF11-4639-9194-92D37EBF45A3")]
    public class KeyObject : Message, IMessage, IParse
    {
        public KeyObject()
        {
        }

        /// <summary>
        /// Only ResponseKeyObjectEx and ExecuteKeyObjectEx assign this, from INFO[1]; in the other
        /// forms it stays 0.
        /// </summary>
        [DispId(40)]
        public byte ConnDev
        {
            get;
            internal set;
        }

        [DispId(41)]
        public byte Progr
        {
            get;
            internal set;
        }

        /// <summary>
        /// Signed 16 bits; constructors taking a ushort cast it, so codes above 32767 read back
        /// negative, e.g. 65534 becomes -2.
        /// </summary>
        [DispId(42)]
        public short KOCode
        {
            get;
            internal set;
        }

        [DispId(43)]
        public override byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // Storing through the base first keeps the array and recomputes the FCS; the INFO
                // reads below go back through this same property and see the stored array.
                base.FieldINFO = value;
                // A null or shorter INFO leaves Progr and KOCode at their previous values; e.g.
                // the one-byte INFO of AskKeyObjectEx is not decoded here.
                if (value != null && value.Length >=3)
                {
                    Progr = INFO[0];
                    // INFO[1] is the high byte and goes into tmpbuf[1], so on a little-endian host
                    // BitConverter reads it as the upper half; e.g. INFO {7, 0x01, 0x02} gives
                    // Progr 7 and KOCode 0x0102 = 258.
                    byte[] tmpbuf = new byte[2];
                    tmpbuf[1] = INFO[1];
                    tmpbuf[0] = INFO[2];
                    KOCode = BitConverter.ToInt16(tmpbuf, 0);
                }
            }
        }

        #region for debud, print current class member
        /// <summary>
        /// Hides rather than overrides Message.ToString, so a caller holding a Message reference
        /// gets "Message" instead.
        /// </summary>
        [DispId(44)]
        public new string ToString()
        {
            return "KeyObject";
        }
        #endregion

        #region IMessage members
        /// <summary>
        /// Hides Message.Clone, so through a Message-typed variable the base copy runs. FT and FC
        /// are not copied: the clone keeps what its constructor set, which for this class is FT 0
        /// and FC null.
        /// </summary>
        [DispId(45)]
        public new IMessage Clone()
        {
            KeyObject cma = new KeyObject();
            byte[] pd = null;
            if (this.PD != null)
            {
                // Element-by-element copy, so the clone does not share the PD array with this
                // instance.
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            // Assigning INFO runs FieldINFO in the clone, which re-decodes Progr and KOCode and
            // recomputes its FCS.
            cma.INFO = info;            
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("E1D29E29-C5B3-430c-9A0D-30D1FBA67CA4")]
    public class AskKeyObject : KeyObject, IMessage, IParse
    {
        /// <summary>
        /// INFO stays null, so ToByteArray yields FT, one FC byte, one PD byte and the two FCS
        /// bytes, five in all.
        /// </summary>
        public AskKeyObject()
            : base()
        {
            FT = Message.TYPE_MESSAGE_ASK;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            PD = new byte[] { 0 };
        }

        #region for debud, print current class member
        [DispId(50)]
        public new string ToString()
        {
            return "AskKeyObject";
        }
        #endregion

        #region IMessage members
        [DispId(51)]
        public new IMessage Clone()
        {
            // The new instance's constructor supplies FT and FC; only PD and INFO are carried
            // over.
            AskKeyObject cma = new AskKeyObject();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("290574B7-1E42-4ef6-916B-79E2A744F3A9")]
    public class AskKeyObjectEx : KeyObject, IMessage, IParse
    {
        /// <summary>
        /// Until Init runs, PD is 1 while INFO is still null.
        /// </summary>
        public AskKeyObjectEx()
            : base()
        {
            FT = Message.TYPE_MESSAGE_ASK;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            PD = new byte[] { 1 };
        }
        /// <summary>
        /// Runs the default constructor first, then Init rewrites every field from progr.
        /// </summary>
        public AskKeyObjectEx(byte progr)
            : this()
        {
            this.Init(progr);    
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(52)]
        public void Init(
            byte progr
            )
        {
            // Restating FT, FC and PD makes Init on any instance give the same frame as the progr
            // constructor.
            FT = Message.TYPE_MESSAGE_ASK;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            PD = new byte[] { 1 };
            int aryLen = 1;
            byte[] info = new byte[aryLen];
            info[0] = progr;
            // A one-byte INFO is below the three-byte threshold in KeyObject.FieldINFO, so nothing
            // is decoded and Progr must be set directly on the next line.
            INFO = info;
            Progr = progr;
        }
        #endregion

        #region for debud, print current class member    
        [DispId(50)]
        public new string ToString()
        {
            return "AskKeyObjectEx";
        }
        #endregion

        #region IMessage members
        [DispId(51)]
        public new IMessage Clone()
        {
            // Because INFO is not decoded for this form, the clone's Progr stays 0 even when its
            // INFO holds a progr byte.
            AskKeyObjectEx cma = new AskKeyObjectEx();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;

            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("1EA57F2C-8716-4cea-AF50-67D7000F7C79")]
    public class ResponseKeyObject : KeyObject, IMessage, IParse
    {
        public ResponseKeyObject()
            : base()
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            // One progr byte plus a 16-bit code gives 3; PD carries that single length byte.
            int infoLen = 1 + sizeof(ushort);
            PD = new byte[]{(byte)infoLen};
            // Assigning the zeroed array decodes to Progr 0 and KOCode 0.
            INFO = new byte[infoLen];
        }
        public ResponseKeyObject(byte progr, ushort koCode)
            : this()
        {
            // The ushort is reinterpreted as short with the same 16 bits; e.g. 0x8001 becomes
            // -32767 and is still written as bytes 0x80, 0x01.
            this.Init(progr, (short) koCode);
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(50)]
        public void Init(
            byte progr,
            short koCode
            )
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            int infoLen = 1 + sizeof(ushort);
            PD = new byte[]{(byte)infoLen};
            byte[] info = new byte[infoLen];
            info[0] = progr;
            // Written high byte first, the order FieldINFO decodes; e.g. koCode -2 (0xFFFE) gives
            // info[1] 0xFF and info[2] 0xFE, which decode back to -2.
            info[1] = (byte)(((ushort)koCode) >> 8);
            info[2] = (byte)((ushort)koCode);
            INFO = info;
            // These restate what the INFO assignment already decoded, so the properties match the
            // bytes just stored.
            Progr = progr;
            KOCode = koCode;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(51)]
        public new string ToString()
        {
            return "ResponseKeyObject";
        }
        #endregion
        #region IMessage members
        [DispId(52)]
        public new IMessage Clone()
        {
            ResponseKeyObject cma = new ResponseKeyObject();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("F003FDBB-4713-4924-9CF7-0E8C1AF0B5DF")]
    public class ResponseKeyObjectEx : KeyObject, IMessage, IParse
    {
        /// <summary>
        /// Decoded from INFO[0]; only this class and ExecuteKeyObjectEx carry it.
        /// </summary>
        [DispId(50)]
        public byte Device
        {
            get;
            internal set;
        }

        [DispId(51)]
        public override byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // base.FieldINFO is KeyObject's setter, which already reads INFO[0] as Progr and
                // INFO[1..2] as KOCode; with five or more bytes those values are replaced just
                // below, while three or four bytes keep the base decoding.
                base.FieldINFO = value;
                if (value != null && value.Length >= 5)
                {
                    Device = INFO[0];
                    ConnDev  = INFO[1];
                    Progr = INFO[2];
                    byte[] tmpbuf = new byte[2];
                    // Same high-byte-first order at offsets 3 and 4; e.g. INFO {2, 9, 4, 0x01,
                    // 0x2C} gives Device 2, ConnDev 9, Progr 4 and KOCode 300.
                    tmpbuf[1] = INFO[3];
                    tmpbuf[0] = INFO[4];
                    KOCode = BitConverter.ToInt16(tmpbuf, 0);
                }
            }
        }
        public ResponseKeyObjectEx()
            : base()
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            // A three-byte PD, unlike the single PD byte of the non-Ex forms.
            PD = new byte[] { 5, 0, 5 };
            // base.INFO still reaches the FieldINFO override, since INFO forwards to a virtual
            // property; five zero bytes decode every property to 0.
            base.INFO = new byte[5];            
        }
        public ResponseKeyObjectEx(byte device, byte connDev, byte progr, ushort koCode)
            : this()
        {
            this.Init(device, connDev, progr, (short) koCode);
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(53)]
        public void Init(
            byte device,
            byte connDev,
            byte progr,
            short koCode
            )
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            PD = new byte[] { 5, 0, 5 };
            byte[] info = new byte[5];
            info[0] = device;
            info[1] = connDev;
            info[2] = progr;
            info[3] = (byte)(((ushort)koCode) >> 8);
            info[4] = (byte)((ushort)koCode);
            // This assignment decodes Device, ConnDev, Progr and KOCode; the four assignments
            // after it restate the same values.
            base.INFO = info;
            Device = device;
            ConnDev = connDev;
            Progr = progr;
            KOCode = koCode;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(54)]
        public new string ToString()
        {
            return "ResponseKeyObjectEx";
        }
        #endregion
        #region IMessage members
        [DispId(55)]
        public new IMessage Clone()
        {
            // Device and ConnDev are not copied directly; the INFO assignment below restores them
            // by decoding.
            ResponseKeyObjectEx cma = new ResponseKeyObjectEx();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("E40967E4-B1A6-4621-A4DC-ED1EAC0D3479")]
    public class ExecuteKeyObject : KeyObject, IMessage, IParse
    {
        /// <summary>
        /// Same layout as ResponseKeyObject, differing only in FT.
        /// </summary>
        public ExecuteKeyObject()
            : base()
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            int infoLen = 1 + sizeof(ushort);
            PD = new byte[]{(byte)infoLen};
            INFO = new byte[infoLen];
        }
        public ExecuteKeyObject(byte progr, ushort koCode)
            : this()
        {
            this.Init(progr, (short) koCode);
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(50)]
        public void Init(
            byte progr,
            short koCode
            )
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            // The literal 3 equals the 1 + sizeof(ushort) the constructor computes, so Init leaves
            // PD as the constructor set it.
            PD = new byte[] { 3 };
            byte[] info = new byte[3];
            info[0] = progr;
            info[1] = (byte)(((ushort)koCode) >> 8);
            info[2] = (byte)((ushort)koCode);
            INFO = info;
            Progr = progr;
            KOCode = koCode;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(51)]
        public new string ToString()
        {
            return "ExecuteKeyObject";
        }
        #endregion
        #region IMessage members
        [DispId(52)]
        public new IMessage Clone()
        {
            // FT and FC come from the constructor, which sets the execute type and code 139.
            ExecuteKeyObject cma = new ExecuteKeyObject();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("FF2B7773-2EB8-487c-B388-4BFA2C4245DC")]
    public class ExecuteKeyObjectEx : KeyObject, IMessage, IParse
    {
        [DispId(50)]
        public byte Device
        {
            get;
            internal set;
        }

        [DispId(51)]
        public override byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Same decoding as ResponseKeyObjectEx, after KeyObject's setter has run on the
                // same array.
                if (value != null && value.Length >= 5)
                {
                    Device = INFO[0];
                    ConnDev  = INFO[1];
                    Progr = INFO[2];
                    byte[] tmpbuf = new byte[2];
                    tmpbuf[1] = INFO[3];
                    tmpbuf[0] = INFO[4];
                    KOCode = BitConverter.ToInt16(tmpbuf, 0);
                }
            }
        }
        public ExecuteKeyObjectEx()
            : base()
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            PD = new byte[] { 5, 0, 5 };
            // Five zero bytes pass through the override and set every decoded property to 0.
            base.INFO = new byte[5];            
        }
        public ExecuteKeyObjectEx(byte device, byte connDev, byte progr, ushort koCode)
            : this()
        {
            this.Init(device, connDev, progr, (short) koCode);
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(52)]
        public void Init(byte device, byte connDev, byte progr, short koCode)
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 139 }; //COMMAND_KEY_OBJECT = 139
            // The same three-byte PD as the default constructor, so Init and construction agree.
            PD = new byte[] { 5, 0, 5 };
            byte[] info = new byte[5];
            info[0] = device;
            info[1] = connDev;
            info[2] = progr;
            info[3] = (byte)(((ushort)koCode) >> 8);
            info[4] = (byte)((ushort)koCode);
            // Assigning INFO decodes all four properties; the lines after repeat them.
            base.INFO = info;
            Device = device;
            ConnDev = connDev;
            Progr = progr;
            KOCode = koCode;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(53)]
        public new string ToString()
        {
            return "ExecuteKeyObjectEx";
        }
        #endregion
        #region IMessage members
        [DispId(54)]
        public new IMessage Clone()
        {
            // The fresh instance starts from the constructor's FT and FC; PD and INFO are then
            // overwritten with copies.
            ExecuteKeyObjectEx cma = new ExecuteKeyObjectEx();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;
            return cma;
        }
        #endregion
    }
}
