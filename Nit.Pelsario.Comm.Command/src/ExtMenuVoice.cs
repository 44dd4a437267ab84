/*
 * Models an extended menu entry and converts it to and from the INFO bytes of a Message frame.
 * ExtMenuVoice holds the entry's fields; Init or InitAsk set them and call UpdateFieldINFO, which
 * serializes them into INFO and then calls CalculateFCS. The FieldINFO setter parses an incoming
 * array back into the fields. The layout depends on the header that subclass constructors set
 * first: FT 126, used by the Ask classes, gives a two-byte page-and-position INFO or none, and any
 * other FT gives a 28-byte big-endian layout. The subclass Clones build a new instance through a
 * public constructor rather than copying arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("B382149E-B9D2-4d79-935E-5A8F2124093F")]
    public class ExtMenuVoice : Message, IMessage, IParse
    {
        public ExtMenuVoice()
        {
        }
        /// <summary>
        /// FT, FC, PD and FCS are taken from the source through the base properties. INFO goes
        /// through this class's setter so Page and the other fields are parsed from it, but only a
        /// 2-byte or 28-or-more-byte INFO fills them.
        /// </summary>
        protected ExtMenuVoice(ExtMenuVoice emv)
        {
            base.FieldFT = emv.FieldFT;
            base.FieldFC = emv.FieldFC;
            base.FieldPD = emv.FieldPD;
            this.FieldINFO = emv.FieldINFO;
            base.FieldFCS = emv.FieldFCS;
        }
        /// <summary>
        /// These public fields change INFO only when Init, InitAsk or UpdateFieldINFO runs
        /// afterwards; assigning one directly leaves INFO and FCS as they were.
        /// </summary>
        [DispId(40)]
        public byte Page;
        [DispId(41)]
        public ushort AbsIndex;
        [DispId(42)]
        public ushort Function;
        /// <summary>
        /// Carried as a six-byte unsigned integer, so UpdateFieldINFO drops any fraction and all
        /// but the low 48 bits, e.g. 258.7 goes out as 258.
        /// </summary>
        [DispId(57)]
        public double Arguments;
        [DispId(43)]
        public ushort TextIndex;
        [DispId(44)]
        public ushort IconIndex;
        [DispId(45)]
        public ushort IconUpperLeftXcoord;
        [DispId(46)]
        public ushort IconUpperLeftYcoord;
        [DispId(47)]
        public ushort UpperLeftTouchAreaX;
        [DispId(48)]
        public ushort UpperLeftTouchAreaY;
        [DispId(49)]
        public ushort TouchAreaWidth;
        [DispId(50)]
        public ushort TouchAreaHeight;
        [DispId(51)]
        public byte PositionIndex;

        /// <summary>
        /// Exactly two bytes is the ask form and sets only Page and PositionIndex. Because the
        /// property hides the base one, a set through a Message reference does no parsing.
        /// </summary>
        [DispId(52)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                if (value != null)
                {
                    if (value.Length == 2)
                    {
                        this.Page = value[0];
                        this.PositionIndex = value[1];
                        return;
                    }
                    // 28 or more bytes are read as the full entry, with each 16-bit value high
                    // byte first, e.g. value[1] = 0x01 and value[2] = 0x02 give AbsIndex 258. Any
                    // other length, 1 or 3 to 27, changes only the stored INFO.
                    if (value.Length >= 28)
                    {
                        this.Page = value[0];
                        this.AbsIndex = (ushort)((value[1] << 8) | value[2]);
                        this.Function = (ushort)((value[3] << 8) | value[4]);
                        long args = 0;
                        // Bytes 5 to 10 are folded high byte first into a 48-bit integer, e.g. 00
                        // 00 00 00 01 00 gives Arguments 256.0.
                        for (int i = 5; i <= 10; i++)
                        {
                            args = (args << 8) | value[i];
                        }
                        this.Arguments = args;
                        this.TextIndex = (ushort)((value[11] << 8) | value[12]);
                        this.IconIndex = (ushort)((value[13] << 8) | value[14]);
                        this.IconUpperLeftXcoord = (ushort)((value[15] << 8) | value[16]);
                        this.IconUpperLeftYcoord = (ushort)((value[17] << 8) | value[18]);
                        this.UpperLeftTouchAreaX = (ushort)((value[19] << 8) | value[20]);
                        this.UpperLeftTouchAreaY = (ushort)((value[21] << 8) | value[22]);
                        this.TouchAreaWidth = (ushort)((value[23] << 8) | value[24]);
                        this.TouchAreaHeight = (ushort)((value[25] << 8) | value[26]);
                        this.PositionIndex = value[27];
                    }
                }
            }
        }

        // Questo metodo consente di inizializzare i valori di un extmenu voice andando
        // anche ad aggiornare il campo FieldINFO
        [DispId(53)]
        public void Init(byte page, ushort abs_index, ushort function, 
            double arguments, 
            ushort text_index, ushort icon_index, ushort icon_upper_left_X_coord, 
            ushort icon_upper_left_Y_coord, ushort upper_left_touch_area_X, 
            ushort upper_left_touch_area_Y, ushort touch_area_width, 
            ushort touch_area_height, byte position_index)
        {
            // The fields are assigned before UpdateFieldINFO because it reads them. With FT 126,
            // only Page and PositionIndex reach INFO.
            this.Page = page;
            this.AbsIndex = abs_index;
            this.Function = function;
            this.Arguments = arguments;
            this.TextIndex = text_index;
            this.IconIndex = icon_index;
            this.IconUpperLeftXcoord = icon_upper_left_X_coord;
            this.IconUpperLeftYcoord = icon_upper_left_Y_coord;
            this.UpperLeftTouchAreaX = upper_left_touch_area_X;
            this.UpperLeftTouchAreaY = upper_left_touch_area_Y;
            this.TouchAreaWidth = touch_area_width;
            this.TouchAreaHeight = touch_area_height;
            this.PositionIndex = position_index;
            
            this.UpdateFieldINFO();
        }

        /// <summary>
        /// Sets only the two ask fields. On a message whose FT is not 126, UpdateFieldINFO still
        /// writes the full 28 bytes from whatever the other fields hold.
        /// </summary>
        [DispId(54)]
        public void InitAsk(byte page, byte position_index)
        {
            this.Page = page;
            this.PositionIndex = position_index;

            this.UpdateFieldINFO();
        }

        /// <summary>
        /// INFO passes through the parsing setter in the copy constructor, so the clone's fields
        /// follow INFO rather than this instance's fields if the two differ.
        /// </summary>
        [DispId(55)]
        public new IMessage Clone()
        {
            return new ExtMenuVoice(this);
        }

        [DispId(56)]
        public new string ToString()
        {
            return "ExtMenuVoice";
        }

        #region help methods
        /// <summary>
        /// Writes straight to base.FieldINFO, so the parsing setter does not run; the fields
        /// already hold the values being written.
        /// </summary>
        protected void UpdateFieldINFO()
        {
            // With FT 126, FieldPD must hold at least one byte. PD[0] is widened with a zero high
            // byte, which on a little-endian host equals PD[0]. A value of 2 or more, as in
            // AskExtMenuVoiceEx, gives {Page, PositionIndex}; 0 or 1 sets INFO to null.
            if (base.FieldFT == 126)
            {
                byte[] pdE = new byte[2];
                pdE[1] = 0;
                pdE[0] = base.FieldPD[0];
                if(System.BitConverter.ToUInt16(pdE, 0) >= 2)
                {
                    base.FieldINFO = new byte[2];
                    base.FieldINFO[0] = this.Page;
                    base.FieldINFO[1] = this.PositionIndex;
                }
                else
                {
                    base.FieldINFO = null;
                }
            }
            else
            {
                // Mirror of the setter's layout: Page in byte 0, then AbsIndex and Function high
                // byte first, six Arguments bytes, the eight 16-bit text, icon and touch values,
                // and PositionIndex in byte 27.
                base.FieldINFO = new byte[28];
                base.FieldINFO[0] = this.Page;
                base.FieldINFO[1] = (byte)(this.AbsIndex >> 8);
                base.FieldINFO[2] = (byte)(this.AbsIndex);
                base.FieldINFO[3] = (byte)(this.Function >> 8);
                base.FieldINFO[4] = (byte)(this.Function);
                // The ulong cast truncates toward zero, and bytes run from bit 40 down, e.g. 258.0
                // gives bytes 5 to 10 = 00 00 00 00 01 02.
                base.FieldINFO[5] = (byte)((ulong)this.Arguments >> 40);
                base.FieldINFO[6] = (byte)((ulong)this.Arguments >> 32);
                base.FieldINFO[7] = (byte)((ulong)this.Arguments >> 24);
                base.FieldINFO[8] = (byte)((ulong)this.Arguments >> 16);
                base.FieldINFO[9] = (byte)((ulong)this.Arguments >> 8);
                base.FieldINFO[10] = (byte)((ulong)this.Arguments);
                base.FieldINFO[11] = (byte)(this.TextIndex >> 8);
                base.FieldINFO[12] = (byte)(this.TextIndex);
                base.FieldINFO[13] = (byte)(this.IconIndex >> 8);
                base.FieldINFO[14] = (byte)(this.IconIndex);
                base.FieldINFO[15] = (byte)(this.IconUpperLeftXcoord >> 8);
                base.FieldINFO[16] = (byte)(this.IconUpperLeftXcoord);
                base.FieldINFO[17] = (byte)(this.IconUpperLeftYcoord >> 8);
                base.FieldINFO[18] = (byte)(this.IconUpperLeftYcoord);
                base.FieldINFO[19] = (byte)(this.UpperLeftTouchAreaX >> 8);
                base.FieldINFO[20] = (byte)(this.UpperLeftTouchAreaX);
                base.FieldINFO[21] = (byte)(this.UpperLeftTouchAreaY >> 8);
                base.FieldINFO[22] = (byte)(this.UpperLeftTouchAreaY);
                base.FieldINFO[23] = (byte)(this.TouchAreaWidth >> 8);
                base.FieldINFO[24] = (byte)(this.TouchAreaWidth);
                base.FieldINFO[25] = (byte)(this.TouchAreaHeight >> 8);
                base.FieldINFO[26] = (byte)(this.TouchAreaHeight);
                base.FieldINFO[27] = (byte)this.PositionIndex;
            }
            // Called after INFO is final, so it works on the bytes just written, including when
            // INFO was set to null.
            CalculateFCS();
        }
        #endregion
    }

    [Guid("1515DDAC-B39D-4b0e-8B52-D64974695990")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskExtMenuVoice : ExtMenuVoice, IMessage, IParse
    {
        public AskExtMenuVoice()
        {
            // PD is a single zero byte, which UpdateFieldINFO treats as the case that leaves INFO
            // null.
            base.FieldFT = 126;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            byte[] pd = new byte[1];
            base.FieldPD = pd;
        }

        /// <summary>
        /// Returns a fresh default instance; nothing set on this one, including PD, INFO, Page or
        /// PositionIndex, is carried over.
        /// </summary>
        [DispId(60)]
        public new IMessage Clone()
        {
            return new AskExtMenuVoice();
        }

        [DispId(61)]
        public new string ToString()
        {
            return "AskExtMenuVoice";
        }

    }

    [Guid("F3CDE176-EA2A-4b4d-AA39-2496312F61EB")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskExtMenuVoiceEx : ExtMenuVoice, IMessage, IParse
    {
        public AskExtMenuVoiceEx()
        {
            base.FieldFT = 126;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            byte[] pd = new byte[1];
            // PD[0] = 2 selects the two-byte INFO form once InitAsk runs.
            pd[0] = 2;
            base.FieldPD = pd;
        }

        /// <summary>
        /// The header is set before InitAsk because UpdateFieldINFO branches on FT and reads PD[0],
        /// e.g. page 3 and position 7 give INFO {3, 7}.
        /// </summary>
        public AskExtMenuVoiceEx(byte page, byte position_index)
        {
            base.FieldFT = 126;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            byte[] pd = new byte[1];
            pd[0] = 2;
            base.FieldPD = pd;

            InitAsk(page, position_index);
        }

        /// <summary>
        /// Rebuilds from Page and PositionIndex, so INFO and FCS are regenerated rather than
        /// copied.
        /// </summary>
        [DispId(60)]
        public new IMessage Clone()
        {
            return new AskExtMenuVoiceEx(this.Page, this.PositionIndex);
        }

        [DispId(61)]
        public new string ToString()
        {
            return "AskExtMenuVoiceEx";
        }
    }

    [Guid("40A525A6-6C6A-47a4-AB59-028DCC86EBD9")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseExtMenuVoice : ExtMenuVoice, IMessage, IParse
    {
        /// <summary>
        /// PD is preset to {5, 0, 28}; INFO is built only when Init is called.
        /// </summary>
        public ResponseExtMenuVoice()
        {
            base.FieldFT = 127;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            base.FieldPD = new byte[3];
            base.FieldPD[0] = 5;
            base.FieldPD[1] = 0;
            base.FieldPD[2] = 28;
        }
        /// <summary>
        /// FT 127 is not 126, so Init builds the full 28-byte INFO and then runs CalculateFCS.
        /// </summary>
        public ResponseExtMenuVoice(byte page, ushort abs_index, ushort function, double arguments,
            ushort text_index, ushort icon_index, ushort icon_upper_left_X_coord, ushort icon_upper_left_Y_coord,
            ushort upper_left_touch_area_X, ushort upper_left_touch_area_Y, ushort touch_area_width,
            ushort touch_area_height, byte position_index)
        {
            base.FieldFT = 127;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            base.FieldPD = new byte[3];
            base.FieldPD[0] = 5;
            base.FieldPD[1] = 0;
            base.FieldPD[2] = 28;

            this.Init(page, abs_index, function, arguments, text_index, 
                icon_index, icon_upper_left_X_coord, icon_upper_left_Y_coord, upper_left_touch_area_X, 
                upper_left_touch_area_Y, touch_area_width, touch_area_height, position_index);
        }
        private ResponseExtMenuVoice(ExtMenuVoice emv)
            : base(emv)
        {

        }

        /// <summary>
        /// Rebuilds through the full constructor, so INFO and FCS are regenerated from the fields,
        /// and a PD changed after construction reverts to {5, 0, 28}.
        /// </summary>
        [DispId(60)]
        public new IMessage Clone()
        {
            return new ResponseExtMenuVoice(this.Page, this.AbsIndex, this.Function,
                this.Arguments, this.TextIndex, this.IconIndex, this.IconUpperLeftXcoord,
                this.IconUpperLeftYcoord, this.UpperLeftTouchAreaX, this.UpperLeftTouchAreaY,
                this.TouchAreaWidth, this.TouchAreaHeight, this.PositionIndex);
        }

        [DispId(61)]
        public new string ToString()
        {
            return "ResponseExtMenuVoice";
        }

    }
    [Guid("E1F6ABDC-4CB2-4e84-A4B5-64EF84AC916D")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteExtMenuVoice : ExtMenuVoice, IMessage, IParse
    {
        /// <summary>
        /// Same frame as ResponseExtMenuVoice except FT 125, so Init also takes the 28-byte branch.
        /// </summary>
        public ExecuteExtMenuVoice()
        {
            base.FieldFT = 125;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            base.FieldPD = new byte[3];
            base.FieldPD[0] = 5;
            base.FieldPD[1] = 0;
            base.FieldPD[2] = 28;
        }

        public ExecuteExtMenuVoice(byte page, ushort abs_index, ushort function, double arguments,
            ushort text_index, ushort icon_index, ushort icon_upper_left_X_coord, ushort icon_upper_left_Y_coord,
            ushort upper_left_touch_area_X, ushort upper_left_touch_area_Y, ushort touch_area_width,
            ushort touch_area_height, byte position_index)
        {
            base.FieldFT = 125;
            byte[] fc = new byte[1];
            fc[0] = 122;
            base.FieldFC = fc;
            base.FieldPD = new byte[3];
            base.FieldPD[0] = 5;
            base.FieldPD[1] = 0;
            base.FieldPD[2] = 28;

            this.Init(page, abs_index, function, arguments, text_index,
                icon_index, icon_upper_left_X_coord, icon_upper_left_Y_coord, upper_left_touch_area_X,
                upper_left_touch_area_Y, touch_area_width, touch_area_height, position_index);
        }

        private ExecuteExtMenuVoice(ExtMenuVoice emv) : base(emv)
        {
        }

        /// <summary>
        /// As in ResponseExtMenuVoice, the clone's INFO, FCS and PD come from the constructor and
        /// the current field values.
        /// </summary>
        [DispId(60)]
        public new IMessage Clone()
        {
            return new ExecuteExtMenuVoice(this.Page, this.AbsIndex, this.Function,
                this.Arguments, this.TextIndex, this.IconIndex, this.IconUpperLeftXcoord,
                this.IconUpperLeftYcoord, this.UpperLeftTouchAreaX, this.UpperLeftTouchAreaY,
                this.TouchAreaWidth, this.TouchAreaHeight, this.PositionIndex);
        }

        [DispId(61)]
        public new string ToString()
        {
            return "ExecuteExtMenuVoice";
        }

    }
}
