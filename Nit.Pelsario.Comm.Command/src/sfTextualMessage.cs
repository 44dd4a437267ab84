/*
 * Represents a text-message frame on the MessageSoft base, with INFO laid out as a big-endian
 * 16-bit index, a language byte, a length byte and then the text bytes. sfTextualMessage parses
 * the four leading bytes from INFO. sfResponseTextualMessage also extracts the text, presets FT
 * 0x7f and FC 0x72, and builds INFO from separate values in Init. Each Clone takes PD from its
 * argument and copies INFO, so the new message re-parses it through its own setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("D6CB324F-51A8-47b0-BB60-A39F216AE3B1")]
    public class sfTextualMessage : MessageSoft, IMessageSoft, IMessage, IParse
    {
        public sfTextualMessage()
        {

        }
        
        [DispId(40)]
        public short Index { get; internal set; }

        [DispId(41)]
        public byte LanguageIndex { get; internal set; }

        [DispId(42)]
        public byte MsgCharLength { get; internal set; }

        /// <summary>
        /// This class's setter leaves Text untouched; the response subclass fills it from INFO and
        /// in Init.
        /// </summary>
        [DispId(43)]
        public byte[] Text { get; internal set; }

        /// <summary>
        /// INFO shorter than four bytes is stored but leaves the properties unchanged.
        /// </summary>
        [DispId(44)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set 
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {

                    // ricavo il valore di index che sta nei primi due byte
                    Byte[] bytesConvertIndex = new Byte[2];
                    // The bytes go in reversed because BitConverter uses host byte order; on a
                    // little-endian host {0x01, 0x2C, ...} gives Index 300, and {0x80, 0x00, ...}
                    // gives -32768.
                    bytesConvertIndex[1] = FieldINFO[0];
                    bytesConvertIndex[0] = FieldINFO[1];
                    Index = BitConverter.ToInt16(bytesConvertIndex, 0);
                    this.LanguageIndex = FieldINFO[2];
                    this.MsgCharLength = FieldINFO[3];
                }
            }
        }

        [DispId(45)]
        public new string ToString()
        {
            return "sfTextualMessage";
        }

        /// <summary>
        /// pd is assigned as passed, while INFO is copied byte by byte and re-parsed by the new
        /// instance's setter. A null INFO gives the clone a null INFO.
        /// </summary>
        [DispId(46)]
        public override IMessage Clone(byte[] pd)
        {
            sfTextualMessage tmmTextualMessage = new sfTextualMessage();
            tmmTextualMessage.FieldPD = pd;
            Byte[] data_ = null;
            if (base.FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            tmmTextualMessage.FieldINFO = data_;
            return tmmTextualMessage;
        }
    }

    [Guid("87524E84-190D-4a5e-BB3C-EA13CD1DE6B7")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class sfResponseTextualMessage : sfTextualMessage, IMessageSoft, IMessage, IParse
    {

        /// <summary>
        /// Presets only FT and FC; PD comes from Clone's argument or the caller.
        /// </summary>
        public sfResponseTextualMessage()
        {
            this.FieldFT = 0x7f;
            this.FieldFC = new byte[] { 0x72 };
        }

        /// <summary>
        /// Init sets FT and FC itself, so this constructor gets the same header. The UInt16 index
        /// keeps its bits as Int16, e.g. 65535 becomes -1.
        /// </summary>
        public sfResponseTextualMessage(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
        {
            this.Init((Int16)index, languageIndex, msgCharLength, ref text);
        }

        /// <summary>
        /// INFO is 4 plus the text length, e.g. index 300, language 1, length 5 and text {0x41,
        /// 0x42} give {0x01, 0x2C, 1, 5, 0x41, 0x42}. msgCharLength is stored as given, independent
        /// of the text's length. A null text gives a four-byte INFO and a null Text.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 index, byte languageIndex,
            byte msgCharLength, ref byte[] text)
        {
            long textLength = 0;
            if (text != null)
                textLength = text.Length;
            
            this.FieldFT = 0x7f;
            this.FieldFC = new byte[] { 0x72 };

            // Writes base.FieldINFO directly and so skips the parsing setter, which is why the
            // properties are assigned explicitly below. Text keeps the caller's array itself.
            base.FieldINFO = new byte[4 + textLength];
            base.FieldINFO[0] = (byte)((UInt16)(index) >> 8);
            base.FieldINFO[1] = (byte)(index);
            base.FieldINFO[2] = (byte)languageIndex;
            base.FieldINFO[3] = (byte)msgCharLength;
            for (int i = 0; i < textLength; i++)
            {
                base.FieldINFO[4 + i] = (byte)text[i];
            }

            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.MsgCharLength = msgCharLength;
            this.Text = text;
        }

        /// <summary>
        /// Unlike the base setter, this one also fills Text.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {

                    // ricavo il valore di index che sta nei primi due byte
                    Byte[] bytesConvertIndex = new Byte[2];
                    bytesConvertIndex[1] = FieldINFO[0];
                    bytesConvertIndex[0] = FieldINFO[1];
                    Index = BitConverter.ToInt16(bytesConvertIndex, 0);
                    this.LanguageIndex = FieldINFO[2];
                    this.MsgCharLength = FieldINFO[3];
                    // Text is a new array holding bytes 4 onward, so exactly four bytes give an
                    // empty Text.
                    this.Text = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                    {
                        this.Text[i - 4] = FieldINFO[i];
                    }
                }
            }
        }

        [DispId(52)]
        public new string ToString()
        {
            return "sfResponseTextualMessage";
        }

        /// <summary>
        /// Returns true only when the first PD byte is 5, so pd must be non-null and non-empty. It
        /// hides the base member, so a call through a base reference does not reach it.
        /// </summary>
        [DispId(53)]
        public new bool IsValid(byte[] pd)
        {
            byte response = 5;
            if (pd[0] == response)
                return true;

            return false;
        }

        /// <summary>
        /// Hides rather than overrides Clone(byte[]), so a call through an sfTextualMessage or
        /// MessageSoft reference runs the base override and yields a plain sfTextualMessage. Here
        /// the clone gets FT and FC from its constructor, pd as passed, and Text re-extracted from
        /// the copied INFO.
        /// </summary>
        [DispId(54)]
        public new IMessage Clone(byte[] pd)
        {
            sfResponseTextualMessage tmmTextualMessage = new sfResponseTextualMessage();
            tmmTextualMessage.FieldPD = pd;
            Byte[] data_ = null;
            if (base.FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            tmmTextualMessage.FieldINFO = data_;
            return tmmTextualMessage;
        }
    }

}
