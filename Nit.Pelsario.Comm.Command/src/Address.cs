/*
 * Models the message that carries a two-byte address plus one key byte, in ask, response and
 * execute forms. The Address base decodes INFO into AddressValue and KeyObject whenever FieldINFO
 * is set. ResponseAddress and ExecuteAddress go the other way, encoding both values into INFO
 * through Init. Each subclass sets FT and FC (142) in its constructor, so only PD and INFO vary
 * per instance. Clone builds a fresh object of the same class and copies just those two arrays
 * into it.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Shared base for the three address messages; its constructor sets no FT, FC or PD, so a bare
    /// Address has only what Message provides.
    /// </summary>
    [Guid("3FCB5210-93FB-47d5-B873-7D94D160C7AA")]
    public class Address : Message, IMessage, IParse
    {
        public Address()
        {

        }

        [DispId(40)]
        public short AddressValue 
        { 
            get; 
            internal set; 
        }

        [DispId(70)]
        public short KeyObject
        {
            get;
            internal set;
        }
        //address takes 2 bytes, high byte first
        [DispId(41)]
        public override byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // A value shorter than three bytes is still stored by the base setter, but
                // AddressValue and KeyObject keep their previous values.
                if (value!=null && value.Length >= 3)
                {
                    // The first two INFO bytes are swapped into tmpbuf because BitConverter reads
                    // in the machine's byte order. On a little-endian host, INFO {0x01, 0x2C, 5}
                    // gives tmpbuf {0x2C, 0x01}, AddressValue 300 and KeyObject 5.
                    byte[] tmpbuf = new byte[2];
                    tmpbuf[1] = INFO[0];
                    tmpbuf[0] = INFO[1];

                    // The unsigned result is cast to short, so addresses from 0x8000 up read back
                    // as negative; for example, bytes {0xFF, 0xFF} give -1.
                    AddressValue = (short)BitConverter.ToUInt16(tmpbuf, 0);
                    this.KeyObject = INFO[2];
                }
            }
        }

        #region for debud, print current class member
        /// <summary>
        /// Declared with new, so it does not override object.ToString, and a call through an
        /// Address reference returns "Address" even for a subclass instance.
        /// </summary>
        [DispId(42)]
        public new string ToString()
        {
            return "Address";
        }
        #endregion

        #region IMessage members
        [DispId(43)]
        public new IMessage Clone()
        {
            // Only PD and INFO are copied, element by element, so the clone shares no array with
            // this object. FT and FC are not copied; they come from the new instance's own
            // constructor.
            Address cma = new Address();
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
    [Guid("041284D5-3B19-4a54-B28B-C6953AB4AB69")]
    public class AskAddress : Address, IMessage, IParse
    {
        public AskAddress()
            : base()
        {
            // The ask form carries no data: PD is {0} and INFO is left unset.
            FT = Message.TYPE_MESSAGE_ASK;
            FC = new byte[] { 142 };
            PD = new byte[] { 0 };
        }
        #region for debud, print current class member
        [DispId(45)]
        public new string ToString()
        {
            return "AskAddress";
        }
        #endregion

        #region IMessage members
        [DispId(46)]
        public new IMessage Clone()
        {
            AskAddress cma = new AskAddress();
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
    [Guid("3E77EB7F-F657-4f1f-B26D-8671F6441D4A")]
    public class ResponseAddress : Address, IMessage, IParse
    {
        public ResponseAddress()
            : base()
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 142 };
            PD = new byte[] { 3 };
            // Three zero bytes give the default response the same layout as one built by Init.
            INFO = new byte[] { 0, 0, 0 };//Address need 2 bytes
        }
        /// <summary>
        /// The ushort is reinterpreted as short, so 65535 becomes -1. Init still emits bytes 0xFF,
        /// 0xFF, so the bytes sent match the ushort given.
        /// </summary>
        public ResponseAddress(ushort address, byte keyObj)
            :base()
        {
            Init((short) address, keyObj);
        }

        #region ICommBytesInit members
        //buildup Message
        [DispId(45)]
        public void Init(
            short address,
            byte keyObj
            )
        {
            // Init rewrites FT, FC and PD as well as INFO, so it yields a complete message even
            // though this constructor chains to base() rather than this().
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 142 };
            PD = new byte[] { 3 };//Address need 2 bytes
            byte[] info = new byte[3];
            // High byte first: address 300 (0x012C) gives info {1, 44, keyObj}. The byte cast
            // keeps the low 8 bits after the shift.
            info[0] = (byte)(address >> 8); //high byte
            info[1] = (byte)address; //low byte
            info[2] = keyObj;
            INFO = info;

            // Set here as well, so the properties match INFO without a round trip through
            // FieldINFO.
            AddressValue = address;
            this.KeyObject = keyObj;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(47)]
        public new string ToString()
        {
            return "ResponseAddress";
        }
        #endregion
        #region IMessage members
        [DispId(48)]
        public new IMessage Clone()
        {
            ResponseAddress cma = new ResponseAddress();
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
    [Guid("7CAD922D-F20C-4171-9E5D-98D38236E1DF")]
    public class ExecuteAddress : Address, IMessage, IParse
    {
        public ExecuteAddress()
            : base()
        {
            // The default execute message has PD 3 and three zero INFO bytes until Init fills
            // them.
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 142 };
            PD = new byte[] { 3 };
            INFO = new byte[3];
        }
        public ExecuteAddress(ushort address, byte keyObj)
            :base()
        {
            Init((short) address, (byte)keyObj);
        }

        #region ICommBytesInit members
        //buildup Message
        [DispId(45)]
        public void Init(
            short address,
            byte keyObj
            )
        {
            // Same encoding as ResponseAddress.Init; only FT differs.
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 142 };
            PD = new byte[] { 3 };
            byte[] info = new byte[3];
            info[0] = (byte)(address >> 8); //high byte
            info[1] = (byte)address; //low byte
            info[2] = keyObj;
            INFO = info;
            AddressValue = address;
            this.KeyObject = keyObj;
        }
        #endregion

        #region for debud, print current class member    
        [DispId(47)]
        public new string ToString()
        {
            return "ExecuteAddress";
        }
        #endregion

        #region IMessage members
        [DispId(48)]
        public new IMessage Clone()
        {
            ExecuteAddress cma = new ExecuteAddress();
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
