/*
 * Builds and decodes messages with function code 0x72 whose FieldINFO payload starts with a
 * four-byte header: a big-endian 16-bit Index, then LanguageIndex, then MsgCharLength, with any
 * text bytes after it. The Init methods write that header and the text into FieldINFO and set the
 * matching properties directly. Where the first FieldPD byte is 0x05 or 0x06, Init writes the
 * payload length into the two FieldPD bytes after it. Each FieldINFO setter runs the other way,
 * storing the array and then decoding the header (and, in the Response and Execute types, the
 * text) back into the properties. Clone makes a new instance, copies FieldPD and then FieldINFO
 * into it, and lets that setter rebuild the decoded properties. ToString, Clone and FieldINFO are
 * hidden with new rather than overridden, so which version runs depends on the static type of the
 * reference used.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase TextualMessage
    /// </summary>
    [Guid("A3411D3E-2F6F-4111-AF5F-7CD7C96C3065")]
    public class TextualMessage : Message, IMessage, IParse
    {
        #region Store
        /// <summary>
        ///  Index del mensaje.
        /// </summary>
        [System.Runtime.InteropServices.DispId(40)]
        public Int16 Index { get; internal set; }
        //***********************************************
        /// <summary>
        ///  Indice del idioma.
        /// </summary>
        [System.Runtime.InteropServices.DispId(41)]
        public byte LanguageIndex { get; internal set; }
        //***********************************************
        /// <summary>
        ///  Numero de caracteres por mensaje que se van a mandar
        /// </summary>
        [System.Runtime.InteropServices.DispId(42)]
        public byte MsgCharLength { get; internal set; }
        //***********************************************
        [System.Runtime.InteropServices.DispId(43)]
        public byte[] Text { get; internal set; }
        #endregion
        /// <summary>
        /// Every assignment also decodes the header. Bytes 0 and 1 become Index, byte 2 becomes
        /// LanguageIndex and byte 3 becomes MsgCharLength. A null array, or one shorter than four
        /// bytes, is stored but leaves those properties unchanged. Because the property is hidden
        /// with new, code that reaches the object through a Message reference uses Message's
        /// property and skips this decoding.
        /// </summary>
        [System.Runtime.InteropServices.DispId(44)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // The value is stored first because the lines below read it back through the
                // getter, not through value.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    // The two bytes are swapped before BitConverter, which reads in machine order,
                    // so on a little-endian machine the result is the big-endian value: bytes
                    // 0x01, 0x2C give 0x012C, which is 300.
                    byte[] intArray = new byte[2];
                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];
                    Index = BitConverter.ToInt16(intArray, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];
                }
            }
        }


        //***********************************************
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(45)]
        new public String ToString()
        {
            // ToString is hidden, not overridden, so string formatting and calls through an object
            // or base-class reference still reach the inherited ToString.
            return "TextualMessage";
        }
        //***********************************************
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(46)]
        new public IMessage Clone()
        {
            // The copy gets element-by-element duplicates of FieldPD and FieldINFO, so later edits
            // to either array on one object do not show on the other. FieldFT and FieldFC are not
            // copied; the copy keeps whatever its constructor leaves.
            TextualMessage cl = new TextualMessage();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            // Assigning through this class's setter re-derives Index, LanguageIndex and
            // MsgCharLength on the copy from the copied bytes. If FieldINFO is null or shorter
            // than four bytes, they stay as the new instance had them.
            cl.FieldINFO = aux2;
            return cl;
        }
    }
    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase Ask TextualMessage
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("63047344-FF25-4526-B090-4485A42C484D")]
    public class AskTextualMessage : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// Sets FieldFT 126, function code 0x72 and a one-byte FieldPD of 0x00. This constructor
        /// sets no FieldINFO, so no index is encoded.
        /// </summary>
        public AskTextualMessage():
            base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] {0x72};
            this.FieldPD = new byte[] {0x00};
        }
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        new public String ToString()
        {
            return "AskTextualMessage";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            // The new instance already gets FieldFT 126 and FieldFC 0x72 from its constructor, so
            // copying FieldPD and FieldINFO is enough to reproduce the header.
            AskTextualMessage cl = new AskTextualMessage();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }
        #endregion
    }


    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase Ask TextualMessageEx
    /// </summary>
    [Guid("0D4F62A0-9F27-4ee7-8360-05E9D9C7A982")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskTextualMessageEx : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// The header matches AskTextualMessage except that FieldPD is 0x02. FieldINFO is filled
        /// only when Init runs.
        /// </summary>
        public AskTextualMessageEx():
            base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x02 };
        }
        /// <summary>
        /// Chains to the parameterless constructor and then calls Init, which sets FieldFT, FieldFC
        /// and FieldPD again, so both construction paths end with the same header.
        /// </summary>
        public AskTextualMessageEx(Int16 index):
            this()
        {
            Init(index);
        }
        //=======================================
        [System.Runtime.InteropServices.DispId(52)]
        public void Init(Int16 index)
        {
            // Init repeats the header values, so calling it on any instance leaves the same header
            // in place before the index is written.
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x02 };
            int len = 2;
            byte[] aux = new byte[len];
            // The index goes out big-endian in two bytes. For example, 0x0102 gives 0x01, 0x02.
            // The value -2 (0xFFFE) gives 0xFF, 0xFE, because the arithmetic shift keeps the sign
            // bits and the byte casts keep only the low eight bits.
            aux[0] = (byte)(index >> 8);
            aux[1] = (byte)index;
            this.FieldINFO = aux;
            // Index has to be set here by hand. The inherited FieldINFO setter decodes only arrays
            // of four or more bytes, so the two-byte array above does not change Index.
            Index = index;
        }
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        new public String ToString()
        {
            return "AskTextualMessageEx";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            AskTextualMessageEx cl = new AskTextualMessageEx();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            // The copy receives the two-byte FieldINFO through the inherited setter, which decodes
            // nothing from fewer than four bytes, so the copy's Index stays as its constructor
            // left it.
            cl.FieldINFO = aux2;
            return cl;
        }
        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase Response TextualMessage
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("1816049A-7EFD-4bc0-A760-1DB1E488C266")]
    public class ResponseTextualMessage : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// FieldPD starts as 0x05 followed by two zero length bytes. Only Init writes real length
        /// bytes; this class's FieldINFO setter leaves FieldPD alone.
        /// </summary>
        public ResponseTextualMessage() :
            base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x00 };
        }
        //=======================================
        /// <summary>
        /// este metodo va a inicializar la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {

            // A null text counts as empty, so the payload is then just the four header bytes.
            long size = 0;
            if (text != null)
            {
                size = text.Length;
            }
            // The length written to FieldPD counts the four header bytes plus the text. A 10-byte
            // text gives 14, written as 0x00, 0x0E.
            long length = size + 4;

            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x72 };
            byte[] local = new byte[3];
            local[0] = 0x05;
            // The byte casts keep only the low 16 bits of length, so the value is exact only while
            // the text is at most 65531 bytes. A 65532-byte text would give 65536, written as
            // 0x00, 0x00.
            local[1] = (byte)(length >> 8);
            local[2] = (byte)length;
            this.FieldPD = local;
            byte[] aux = new byte[4 + size];
            // Casting to UInt16 before the shift gives the high byte without sign extension. For
            // an index of -1, both bytes are 0xFF.
            aux[0] = (byte)((UInt16)index >> 8);
            aux[1] = (byte)index;
            aux[2] = languageIndex;
            aux[3] = msgCharLength;

            // Copies the text in after the header. When size is 0 the loop does nothing and the
            // array holds only the header.
            for( int i=0; i<size; i++)
                aux[4+i] = text[i];

            // Writing base.FieldINFO skips this class's decoding setter, so the properties are
            // assigned directly below instead of being parsed back.
            base.FieldINFO = aux;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.MsgCharLength = msgCharLength;
            // Text keeps the caller's array itself, not a copy, and stays null for null input.
            // Decoding through the setter always creates a separate array, empty when there is no
            // text. Init never reassigns text, so passing it by ref leaves the caller's variable
            // unchanged.
            this.Text = text;
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseTextualMessage(UInt16 index, byte languageIndex, byte msgCharLength, byte [] text)
        {
            // This constructor does not chain to the parameterless one, but Init sets FieldFT,
            // FieldFC and FieldPD itself. An index above 32767 becomes negative in the cast (40000
            // becomes -25536), yet Init writes the same two bytes, 0x9C, 0x40.
            Init((Int16)index, languageIndex, msgCharLength, ref text);
        }
        //=======================================
        [System.Runtime.InteropServices.DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            // For four or more bytes, the setter decodes the header as TextualMessage does and
            // then copies every byte after the header into a new Text array. Exactly four bytes
            // give an empty Text. FieldPD, including its length bytes, is left as it was.
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] intArray = new byte[2];
                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];
                    Index = BitConverter.ToInt16(intArray, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];

                    // The size cannot be negative here because this branch runs only for arrays of
                    // at least four bytes.
                    Text = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        Text[i - 4] = FieldINFO[i];
                }
            }
        }
        //=======================================
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public String ToString()
        {
            return "ResponseTextualMessage";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ResponseTextualMessage cl = new ResponseTextualMessage();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            // The copy goes through this class's own setter, so Text is rebuilt as a fresh array
            // from the copied bytes rather than shared with the source.
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase Execute TextualMessage
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("3370EC69-5467-4c1a-8379-F000DF06B5B1")]
    public class ExecuteTextualMessage : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// Same layout and Init as ResponseTextualMessage, but FieldFT is 125, both here and in
        /// Init.
        /// </summary>
        public ExecuteTextualMessage() :
            base()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x00 };
        }
        //=======================================
        /// <summary>
        /// este metodo va a inicializar la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {

            long size = 0;
            if (text != null)
            {
                size = text.Length;
            }
            // Same rule as the response type: the length is the text length plus four, and a null
            // text counts as zero bytes.
            long length = size + 4;

            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x72 };
            byte[] local = new byte[3];
            local[0] = 0x05;
            local[1] = (byte)(length >> 8);
            local[2] = (byte)length;
            this.FieldPD = local;
            byte[] aux = new byte[4 + size];
            aux[0] = (byte)((UInt16)index >> 8);
            aux[1] = (byte)index;
            aux[2] = languageIndex;
            aux[3] = msgCharLength;

            for (int i = 0; i < size; i++)
                aux[4 + i] = text[i];

            // Bypassing this class's setter matters even more here, because that setter would also
            // rewrite FieldPD, which the line above has just built.
            base.FieldINFO = aux;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.MsgCharLength = msgCharLength;
            this.Text = text;
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ExecuteTextualMessage(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
        {
            // Init supplies every header field, so skipping the parameterless constructor leaves
            // nothing unset. The UInt16 to Int16 cast keeps the same bit pattern.
            Init((Int16)index, languageIndex, msgCharLength, ref text);
        }
        //=======================================
        [System.Runtime.InteropServices.DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            // Besides decoding the header and copying Text, this setter rebuilds FieldPD from the
            // array: first the byte 5, then the full FieldINFO length in big-endian order. A
            // 14-byte array gives 0x05, 0x00, 0x0E, the same bytes Init writes for a 10-byte text.
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] intArray = new byte[2];
                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];
                    Index = BitConverter.ToInt16(intArray, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];

                    Text = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        Text[i - 4] = FieldINFO[i];

                    // Convert.ToUInt16 throws OverflowException for arrays longer than 65535
                    // bytes. By then FieldINFO, Index, LanguageIndex, MsgCharLength and Text have
                    // already been updated, while FieldPD has not.
                    ushort length = Convert.ToUInt16(FieldINFO.Length);
                    byte[] aux = new byte[3];
                    aux[2] = (byte)length;
                    aux[1] = (byte)(length >> 8);
                    aux[0] = 5;
                    // The whole FieldPD array is replaced, so any first byte other than 5 that was
                    // there before is lost whenever FieldINFO of four or more bytes is assigned.
                    FieldPD = aux;
                }
            }
        }

        //=======================================
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public String ToString()
        {
            return "ExecuteTextualMessage";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ExecuteTextualMessage cl = new ExecuteTextualMessage();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            // FieldPD is copied first, but the FieldINFO assignment below replaces it with a value
            // computed from the copied bytes whenever those bytes number four or more. Only with
            // shorter or null FieldINFO does this copied FieldPD survive.
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }
        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase ResponseTextualMessageEx
    /// </summary>
    [Guid("4FA0AD73-56B3-4ee4-8138-96FBB82EC708")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseTextualMessageEx : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// Same as ResponseTextualMessage except that the first FieldPD byte is 0x06.
        /// </summary>
        public ResponseTextualMessageEx() :
            base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x06, 0x00, 0x00 };
        }

        //=======================================
        /// <summary>
        /// este metodo va a inicializar la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {

            long size = 0;
            if (text != null)
            {
                size = text.Length;
            }
            long length = size + 4;

            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x72 };
            byte[] local = new byte[3];
            // Only this first byte differs from ResponseTextualMessage's Init; the length bytes
            // follow the same text length plus four rule.
            local[0] = 0x06;
            local[1] = (byte)(length >> 8);
            local[2] = (byte)length;
            this.FieldPD = local;
            byte[] aux = new byte[4 + size];
            aux[0] = (byte)((UInt16)index >> 8);
            aux[1] = (byte)index;
            aux[2] = languageIndex;
            aux[3] = msgCharLength;

            for (int i = 0; i < size; i++)
                aux[4 + i] = text[i];

            // As in the other Init methods, this writes to the base property so the decoding
            // setter does not run, and the properties are assigned directly below.
            base.FieldINFO = aux;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.MsgCharLength = msgCharLength;
            this.Text = text;
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseTextualMessageEx(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
        {
            Init((Int16)index, languageIndex, msgCharLength, ref text);
        }

        //=======================================
        [System.Runtime.InteropServices.DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // Unlike ExecuteTextualMessage's setter, this one leaves FieldPD alone, so
                // assigning FieldINFO here does not update the length bytes that Init wrote.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] intArray = new byte[2];

                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];

                    Index = BitConverter.ToInt16(intArray, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];

                    Text = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        Text[i - 4] = FieldINFO[i];
                }
            }
        }

        //=======================================
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public String ToString()
        {
            return "ResponseTextualMessageEx";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            // The new instance already carries FieldFT 127 and FieldFC 0x72. FieldPD is copied as
            // is, and the setter rebuilds Text from the copied FieldINFO.
            ResponseTextualMessageEx cl = new ResponseTextualMessageEx();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    // procesado

    /// <summary>
    /// Clase ExecuteTextualMessageEx
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("A767CBF0-DD0F-4054-AD0A-68BD8C2304D5")]
    public class ExecuteTextualMessageEx : TextualMessage, IMessage, IParse
    {
        /// <summary>
        /// Pairs FieldFT 125 with a first FieldPD byte of 0x06. The rest of the layout is shared
        /// with the other text-carrying types in this file.
        /// </summary>
        public ExecuteTextualMessageEx() :
            base()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x72 };
            this.FieldPD = new byte[] { 0x06, 0x00, 0x00 };
        }
        //=======================================
        /// <summary>
        /// este metodo va a inicializar la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte msgCharLength, ref byte[] text)
        {

            long size = 0;
            if (text != null)
            {
                size = text.Length;
            }
            long length = size + 4;

            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x72 };
            byte[] local = new byte[3];
            // The first FieldPD byte is 0x06 as in ResponseTextualMessageEx. The two bytes after
            // it hold the big-endian total of text plus four header bytes.
            local[0] = 0x06;
            local[1] = (byte)(length >> 8);
            local[2] = (byte)length;
            this.FieldPD = local;
            byte[] aux = new byte[4 + size];
            aux[0] = (byte)((UInt16)index >> 8);
            aux[1] = (byte)index;
            aux[2] = languageIndex;
            aux[3] = msgCharLength;

            for (int i = 0; i < size; i++)
                aux[4 + i] = text[i];

            base.FieldINFO = aux;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.MsgCharLength = msgCharLength;
            this.Text = text;
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ExecuteTextualMessageEx(UInt16 index, byte languageIndex, byte msgCharLength, byte[] text)
        {
            Init((Int16)index, languageIndex, msgCharLength, ref text);
        }
        //=======================================
        [System.Runtime.InteropServices.DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // This setter decodes Index, LanguageIndex, MsgCharLength and Text like
                // ResponseTextualMessageEx. Unlike ExecuteTextualMessage's setter, it does not
                // rewrite FieldPD.
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    byte[] intArray = new byte[2];

                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];

                    Index = BitConverter.ToInt16(intArray, 0);
                    LanguageIndex = FieldINFO[2];
                    MsgCharLength = FieldINFO[3];

                    Text = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; i++)
                        Text[i - 4] = FieldINFO[i];
                }
            }
        }
        //=======================================

        //=======================================
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public String ToString()
        {
            return "ExecuteTextualMessageEx";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            // Because this setter leaves FieldPD alone, the copy keeps exactly the FieldPD bytes
            // copied from the source, including its first byte 0x06.
            ExecuteTextualMessageEx cl = new ExecuteTextualMessageEx();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion
    }
}
