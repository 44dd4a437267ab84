/*
 * Decodes font-character replies. Assigning FieldINFO to a FontChar reads the character code, a
 * size byte and the pixel width and height from its first five bytes into properties whose setters
 * are internal. AskFontChar is the request form, with the ask FieldFT, the font-char FieldFC, an
 * empty FieldPD and no FieldINFO. Both Clone methods build an instance of their own type and
 * assign copied FieldPD and FieldINFO, so the setter decodes the copy's properties again.
 */
using System;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("09C14706-A6C8-4348-BC8E-B5D6CC22FB6E")]
    public class FontChar : Message, IMessage, IParse
    {
        #region[FIELDS]

        [System.Runtime.InteropServices.DispId(40)]
        public Int16 UnicodeCodification { get; internal set; }

        [System.Runtime.InteropServices.DispId(41)]
        public byte FontDimension { get; internal set; }

        [System.Runtime.InteropServices.DispId(42)]
        public byte WidthPixel { get; internal set; }

        [System.Runtime.InteropServices.DispId(43)]
        public byte HeightPixel { get; internal set; }

        [System.Runtime.InteropServices.DispId(44)]
        public byte[] BitmapArray { get; internal set; }

        [System.Runtime.InteropServices.DispId(45)]
        override public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Decoding reads indices 0 to 4, so the minimum-length constant must be at least
                // 5. A null or shorter array is still stored but leaves the decoded properties as
                // they were.
                if (value != null 
                    && value.Length >= Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_MSG_FONTCHAR_MIN_BYTE)
                {
                    // build 16 bit unicode cod
                    byte[] bb = new byte[2];
                    // FieldINFO[0] is the high byte and FieldINFO[1] the low byte. Swapping them
                    // into bb gives the right value with BitConverter on a little-endian host.
                    // Example: bytes 0x01, 0x02 give bb {0x02, 0x01}, which is 0x0102 = 258.
                    bb[1] = base.FieldINFO[0];
                    bb[0] = base.FieldINFO[1];
                    // Int16 is signed, so codes from 0x8000 up come out negative.
                    UnicodeCodification = BitConverter.ToInt16(bb, 0);

                    FontDimension = base.FieldINFO[2];
                    WidthPixel = base.FieldINFO[3];
                    HeightPixel = base.FieldINFO[4];
                }
            }
        }

        #endregion [FIELDS]

        #region[INITIALIZERS]
        #endregion [INITIALIZERS]

        #region[METHODS]

        [System.Runtime.InteropServices.DispId(46)]
        new public string ToString()
        {
            return "FontChar";
        }

        [System.Runtime.InteropServices.DispId(47)]
        new public IMessage Clone()
        {
            // FieldPD and FieldINFO are copied element by element; FieldFT and FieldFC are not
            // assigned here.
            FontChar result = new FontChar();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }

        #endregion [METHODS]
    }

    [System.Runtime.InteropServices.Guid("EDAD41DE-9EEC-49e4-AFC7-02BBE0179210")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class AskFontChar : FontChar, IMessage, IParse

    {
        public AskFontChar()
            : base()
        {
            // Request form: FieldINFO is not set by this constructor.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_FONTCHAR };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EMPTY };
        }

        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "AskFontChar";
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            // This Clone hides the base one rather than overriding it. A call through a
            // FontChar-typed reference therefore runs FontChar.Clone and returns a plain FontChar.
            AskFontChar result = new AskFontChar();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }
    }
}
