/*
 * Models the date-format message in ask and response forms that share command code 103; its single
 * INFO byte is exposed as DefaultDateFormat. Setting FieldINFO on the DateFormat base stores the
 * bytes and copies the first one into DefaultDateFormat. ResponseDateFormat goes the other way,
 * building that byte from a value through Init. Constructors set FT, FC and PD, and Clone rebuilds
 * the same class and copies only PD and INFO into it.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("F2C7AFE4-EACF-437a-9A0D-F636CE798F27")]
    public class DateFormat : Message, IMessage, IParse 
    {
        public DateFormat()
        {
        }
        [DispId(40)]
        public byte DefaultDateFormat
        { 
            get;
            internal set;
        }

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
                // A null or empty value leaves DefaultDateFormat unchanged. For {4, ...} it
                // becomes 4, and any further bytes are ignored.
                if (value != null && value.Length > 0)
                {
                    DefaultDateFormat = INFO[0];
                }
            }
        }

        #region for debud, print current class member
        [DispId(42)]
        public new string ToString()
        {
            return "DateFormat";
        }
        #endregion

        #region IMessage members
        [DispId(43)]
        public new IMessage Clone()
        {
            // Each array is copied element by element, so the clone can be changed without
            // touching this instance. FT and FC come from the new object's constructor.
            DateFormat cma = new DateFormat();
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
    [Guid("F1986102-0048-426d-939A-FCA70798F0F9")]
    public class AskDateFormat : DateFormat, IMessage, IParse
    {
        public AskDateFormat()
            : base()
        {
            // The ask form sends no data, so PD is 0 and INFO stays unset.
            FT = Message.TYPE_MESSAGE_ASK;
            FC = new byte[] { 103 }; //COMMAND_DATE_FORMAT = 103
            PD = new byte[] { 0 };
        }

        #region for debud, print current class member
        [DispId(50)]
        public new string ToString()
        {
            return "AskDateFormat";
        }
        #endregion

        #region IMessage members
        [DispId(51)]
        public new IMessage Clone()
        {
            AskDateFormat cma = new AskDateFormat();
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
    [Guid("D6C28623-4FAD-4900-B217-280BD980BEDA")]
    public class ResponseDateFormat : DateFormat, IMessage, IParse
    {
        public ResponseDateFormat()
            : base()
        {
            FT = Message.TYPE_MESSAGE_RESPONSE;
            FC = new byte[] { 103 }; //COMMAND_DATE_FORMAT = 103
            PD = new byte[] { 1 };
            // One zero byte matches PD 1 until Init supplies the real format.
            INFO = new byte[1];
        }
        public ResponseDateFormat(byte defaultDateFormat)
            : this()
        {
            this.Init(defaultDateFormat);
        }
        #region ICommBytesInit members
        //buildup Message
        [DispId(50)]
        public void Init(
            byte defaultDateFormat
            )
        {
            // PD stays at the 1 set by the constructor, which matches this one-byte INFO.
            byte[] info = new byte[1];
            info[0] = defaultDateFormat;
            INFO = info;
            DefaultDateFormat = defaultDateFormat;
        }
        #endregion
        #region for debud, print current class member    
        [DispId(51)]
        public new string ToString()
        {
            return "ResponseDateFormat";
        }
        #endregion
        #region IMessage members
        [DispId(52)]
        public new IMessage Clone()
        {
            // The new instance starts with one zero INFO byte, which the copy then replaces. When
            // this INFO is null, the clone's INFO becomes null too.
            ResponseDateFormat cma = new ResponseDateFormat();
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
