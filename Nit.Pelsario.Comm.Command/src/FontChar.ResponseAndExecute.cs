/*
 * Encodes and decodes font-character frames for the response (frame type 0x7F) and execute (0x7D)
 * forms. FieldINFO holds a 5-byte header followed by bitmap bytes: a big-endian 16-bit character
 * code, a font-dimension byte, and the width and height in pixels. Init builds FieldPD from the
 * pixel dimensions and fills FieldINFO. The FieldINFO setter parses the header and bitmap back
 * into the inherited FontChar properties. Clone copies both byte fields into a new instance so the
 * setter runs again.
 */
using System;
using Nit.Pelsario.Comm.Character;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("A5D9B57D-819F-4c36-B666-792D9D9AF053")]  
    public class ResponseFontChar : FontChar, Comm.Character.IMessage, Comm.Character.IParse
    {
        public ResponseFontChar()
        {
            this.FieldFT = 0x7F;
            this.FieldFC = new byte[1] { MessageValues.FontCharFrameCode };//0x69
            this.FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, 0x00, 0x00 };
        }
        /// <summary>
        /// Chains to the parameterless constructor for frame type and code, and Init then
        /// overwrites FieldPD. The UInt16 code is reinterpreted as Int16, so 0xFFFF is held as -1.
        /// </summary>
        public ResponseFontChar(UInt16 unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)unicodeCodification, fontDimension, widthPixel, heightPixel, ref bitmapArray);
        }
        /// <summary>
        /// The length in FieldPD is width*height/8 rounded up, plus 5 header bytes, computed from
        /// the pixel dimensions rather than from bitmapArray's length. A 12x12 glyph gives 144/8 =
        /// 18, so 23. A 5x7 glyph gives 35, whose remainder adds one byte, so 4 + 1 + 5 = 10.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            Int64 bitmapArrayLength = 0;
            Int64 modelInfoFieldLength = 0;

            // The product is int arithmetic of two bytes, at most 255*255, so it cannot overflow.
            if (widthPixel * heightPixel % 8 == 0)
            {
                modelInfoFieldLength = ((widthPixel) * (heightPixel) / 8) + 5;
            }
            else
            {
                modelInfoFieldLength = ((widthPixel) * (heightPixel) / 8) + 1 + 5;
            }

            if (bitmapArray != null)
            {
                bitmapArrayLength = bitmapArray.Length;
            }

            // The length is stored big-endian after the leading 0x05 byte, low 16 bits only.
            this.FieldPD = new byte[3] { 0x05, (byte)(modelInfoFieldLength >> 8), (byte)(modelInfoFieldLength) };


            // FieldINFO is sized from the bitmap actually supplied, so a null bitmapArray yields
            // only the 5-byte header.
            Byte[] FieldINFO = new byte[(5 + bitmapArrayLength)];

            FieldINFO[0] = (byte)((UInt16)unicodeCodification >> 8);
            FieldINFO[1] = (byte)((UInt16)unicodeCodification);
            FieldINFO[2] = fontDimension;
            FieldINFO[3] = widthPixel;
            FieldINFO[4] = heightPixel;

            for (int i = 0; i < bitmapArrayLength; i++)
            {
                FieldINFO[5 + i] = bitmapArray[i];
            }

            // base.FieldINFO uses FontChar's member and skips this class's setter. The properties
            // are then set directly, with BitmapArray keeping the caller's reference.
            base.FieldINFO = FieldINFO;
            this.UnicodeCodification = unicodeCodification;
            this.FontDimension = fontDimension;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
        }
        /// <summary>
        /// Parses only when at least 6 bytes are present, a header plus at least one bitmap byte;
        /// shorter input is stored without updating the properties. Leading bytes 0x00 0x41 give
        /// UnicodeCodification 0x0041 after the swap, on a little-endian host.
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 6))
                {
                    //                    小端模式 大端模式 
                    Byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];

                    UnicodeCodification = (Int16)BitConverter.ToInt16(FieldINFO0, 0);
                    FontDimension = this.FieldINFO[2];
                    WidthPixel = this.FieldINFO[3];
                    HeightPixel = this.FieldINFO[4];

                    // BitmapArray gets a new array holding bytes 5 onward, so it does not share
                    // storage with FieldINFO.
                    BitmapArray = new byte[this.FieldINFO.Length - 5];
                    for (int i = 5; i < this.FieldINFO.Length; i++)
                    {
                        BitmapArray[i - 5] = this.FieldINFO[i];
                    }
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ResponseFontChar";
        }
        /// <summary>
        /// Copies FieldPD and FieldINFO into a new ResponseFontChar. FieldINFO goes through this
        /// setter, so the copy's properties are rebuilt, while FieldPD keeps the copied bytes.
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ResponseFontChar msg = new ResponseFontChar();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Same layout and length rules as ResponseFontChar, with frame type 0x7D.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("8FB9F44A-BDC8-4d71-A5BB-D8EBCD716257")]  
    public class ExecuteFontChar : FontChar, Comm.Character.IMessage, Comm.Character.IParse
    {
        public ExecuteFontChar()
        {
            this.FieldFT = 0x7D;
            this.FieldFC = new byte[1] { MessageValues.FontCharFrameCode };
            this.FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, 0x00, 0x00 };
        }

        public ExecuteFontChar(UInt16 unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            this.Init((Int16)unicodeCodification, fontDimension, widthPixel, heightPixel, ref bitmapArray);
        }
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 unicodeCodification, byte fontDimension, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            Int64 bitmapArrayLength = 0;
            Int64 modelInfoFieldLength = 0;

            if (widthPixel * heightPixel % 8 == 0)
            {
                modelInfoFieldLength = ((widthPixel) * (heightPixel) / 8) + 5;
            }
            else
            {
                modelInfoFieldLength = ((widthPixel) * (heightPixel) / 8) + 1 + 5;
            }

            if (bitmapArray != null)
            {
                bitmapArrayLength = bitmapArray.Length;
            }

            this.FieldPD = new byte[3] { 0x05, (byte)(modelInfoFieldLength >> 8), (byte)(modelInfoFieldLength) };


            Byte[] FieldINFO = new byte[(5 + bitmapArrayLength)];

            FieldINFO[0] = (byte)((UInt16)unicodeCodification >> 8);
            FieldINFO[1] = (byte)((UInt16)unicodeCodification);
            FieldINFO[2] = fontDimension;
            FieldINFO[3] = widthPixel;
            FieldINFO[4] = heightPixel;

            for (int i = 0; i < bitmapArrayLength; i++)
            {
                FieldINFO[5 + i] = bitmapArray[i];
            }

            base.FieldINFO = FieldINFO;
            this.UnicodeCodification = unicodeCodification;
            this.FontDimension = fontDimension;
            this.WidthPixel = widthPixel;
            this.HeightPixel = heightPixel;
            this.BitmapArray = bitmapArray;
        }
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 6))
                {
                    //                    小端模式 大端模式 
                    Byte[] FieldINFO0 = new byte[2];
                    // Same byte swap as ResponseFontChar, written in the opposite statement order;
                    // the resulting value is identical.
                    FieldINFO0[0] = this.FieldINFO[1];
                    FieldINFO0[1] = this.FieldINFO[0];

                    UnicodeCodification = (Int16)BitConverter.ToInt16(FieldINFO0, 0);
                    FontDimension = this.FieldINFO[2];
                    WidthPixel = this.FieldINFO[3];
                    HeightPixel = this.FieldINFO[4];

                    BitmapArray = new byte[this.FieldINFO.Length - 5];
                    for (int i = 5; i < this.FieldINFO.Length; i++)
                    {
                        BitmapArray[i - 5] = this.FieldINFO[i];
                    }
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ExecuteFontChar";
        }
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ExecuteFontChar msg = new ExecuteFontChar();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
}
