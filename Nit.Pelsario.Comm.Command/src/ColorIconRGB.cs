/*
 * Builds and parses the small colour-icon message in three variants that share one INFO layout: a
 * two-byte icon index sent high byte first, a one-byte width, a one-byte height, then the pixel
 * bytes. The ask variant carries only a one-byte PD and no INFO. The response and execute variants
 * get their values in one of two ways: Init writes INFO and a three-byte PD whose last two bytes
 * hold a length, or their FieldINFO setter decodes raw INFO into the typed properties. Each class
 * hides ToString, Clone and FieldINFO with new, so the static type of the reference decides which
 * version runs.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// 小图标
    /// </summary>
    [GuidAttribute("11138231-2126-4d65-8550-5B9BBF6B2FAE")]
    public class ColorIconRGB : Message, IMessage, IParse
    {
        #region attributes

        /// <summary>
        /// 图标索引
        /// </summary>
        [DispId(40)]
        public Int16 IconProgressiveIndex
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Width in pixels as one unsigned byte (0 to 255), set only from INFO byte 2 or by Init.
        /// </summary>
        [DispId(41)]
        public byte WidthPixel
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Height in pixels as one unsigned byte, set only from INFO byte 3 or by Init.
        /// </summary>
        [DispId(42)]
        public byte HeightPixel
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Pixel bytes that follow the 4-byte header. The setter in ColorIconRGB leaves this
        /// unchanged; only Init and the response and execute setters fill it.
        /// </summary>
        [DispId(43)]
        public byte[] BitmapArray
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Stores the raw bytes first, then decodes the header when at least four bytes are
        /// present. Null or shorter input is still stored, but the properties keep their previous
        /// values.
        /// </summary>
        [DispId(44)]
        public new byte[] FieldINFO
        {
            [DispId(0)]
            get
            {
                return base.FieldINFO;
            }
            [DispId(0)]
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    // The two index bytes are swapped into a buffer because BitConverter reads in
                    // host byte order. On a little-endian host, INFO bytes {0x01, 0x02} give
                    // 0x0102 = 258, so the wire order is high byte first.
                    byte[] byBuffer = new byte[2];

                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    WidthPixel = FieldINFO[2];

                    HeightPixel = FieldINFO[3];
                }
            }
        }

        #endregion

        #region operations

        [DispId(45)]
        public new String ToString()
        {
            return "ColorIconRGB";
        }

        /// <summary>
        /// Copies PD and INFO into fresh arrays, so the clone shares no buffer with this instance.
        /// FT and FC are not copied; they come from the clone's own constructor. Assigning INFO
        /// through the setter re-decodes the header on the clone, and a null INFO leaves the
        /// clone's properties at their defaults.
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            ColorIconRGB obj = new ColorIconRGB();
            byte[] byPD = null;
            if(FieldPD != null)
            {
                byPD = new byte[FieldPD.Length];
                for(int i = 0; i < FieldPD.Length; ++i)
                {
                    byPD[i] = FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (FieldINFO != null)
            {
                byInfo = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    byInfo[i] = FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }

        #endregion
    }

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("7544D9EC-1BCF-4aed-A16B-87AA56809FAD")]
	public class AskColorIconRGB: ColorIconRGB, IMessage, IParse
	{
		#region operations
		/// <summary>
		/// An ask carries PD {0} and leaves INFO unset. Function code 108 is the same for all three
		/// variants.
		/// </summary>
		public AskColorIconRGB()
		{
			FieldFT = (byte)CommandType.Ask;
			FieldFC = new byte[]{108};
			FieldPD = new byte[]{0};
		}
		#endregion

		#region operations

		[DispId(50)]
		public new String ToString()
		{
			return "AskColorIconRGB";
		}
		/// <summary>
		/// Same copy as the base Clone, but it creates an AskColorIconRGB, so the ask FT and FC
		/// from its constructor stay on the copy.
		/// </summary>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskColorIconRGB obj = new AskColorIconRGB();
			byte[] byPD = null;
			if(this.FieldPD != null)
			{
				byPD = new byte[this.FieldPD.Length];
				for(int i = 0; i < this.FieldPD.Length; ++i)
				{
					byPD[i] = this.FieldPD[i];
				}
			}
			obj.FieldPD = byPD;
			byte[] byInfo = null;
			if(this.FieldINFO != null)
			{
				byInfo = new byte[this.FieldINFO.Length];
				for(int i = 0; i < this.FieldINFO.Length; ++i)
				{
					byInfo[i] = this.FieldINFO[i];
				}
			}
			obj.FieldINFO = byInfo;
			return (IMessage)obj;
		}
		#endregion
	}

    [GuidAttribute("A34E383F-12F0-46ab-887E-10D3339A05AF")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseColorIconRGB: ColorIconRGB, IMessage, IParse
	{
		#region operations
		/// <summary>
		/// PD starts as {5, 0, 0}; Init replaces the two zero length bytes.
		/// </summary>
		public ResponseColorIconRGB()
		{
			FieldFT = (byte)CommandType.Response;
			FieldFC = new byte[]{108};
			FieldPD = new byte[]{5, 0, 0};
		}

        /// <summary>
        /// The index arrives as UInt16 and is cast to Int16, so values above 32767 keep their bits
        /// but read back negative: 40000 becomes -25536.
        /// </summary>
        public ResponseColorIconRGB(UInt16 iconProgressiveIndex,
            byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            Init((Int16)iconProgressiveIndex, widthPixel,
                heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// The PD length comes from the dimensions, not from the array: 16×16 gives 16*16*3+4 = 772
        /// = 0x0304, so PD is {5, 3, 4}. INFO is sized from the real array length, so the two agree
        /// only when the array holds width*height*3 bytes. A null array leaves INFO as just the 4
        /// header bytes.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex,
            byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            Int64 lBitmapArrayLength = 0;
            Int64 lPDLength = widthPixel * heightPixel * 3 + 4;
            if(bitmapArray != null)
            {
                lBitmapArrayLength = bitmapArray.Length;
            }
            // Only the low 16 bits of the length go into PD, high byte first, then low byte.
            FieldPD = new byte[]{5, (byte)(lPDLength >> 8), (byte)lPDLength};
            byte[] byInfo = new byte[4 + lBitmapArrayLength];
            // Shifting a negative Int16 keeps the sign bits, and the byte cast keeps the low
            // eight, so -1 is written as 0xFF, 0xFF, the same bytes as the original UInt16 65535.
            byInfo[0] = (byte)(iconProgressiveIndex >> 8);
            byInfo[1] = (byte)(iconProgressiveIndex);
            byInfo[2] = widthPixel;
            byInfo[3] = heightPixel;
            for(int i = 0; i < lBitmapArrayLength; ++i)
            {
                byInfo[4 + i] = bitmapArray[i];
            }
            // base.FieldINFO goes to ColorIconRGB's setter, which stores the array and re-reads
            // index, width and height from it. The assignments below set the same values again and
            // add BitmapArray.
            base.FieldINFO = byInfo;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            // BitmapArray refers to the caller's array, not to the copy inside INFO, so later
            // edits to that array show here but not in INFO.
            BitmapArray = bitmapArray;
        }

		#endregion

		#region attributes

        /// <summary>
        /// Decodes the header the same way as the base, then copies every byte from offset 4 onward
        /// into a new BitmapArray. A 4-byte INFO gives an empty array.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            [DispId(0)]
            get
            {
                return base.FieldINFO;
            }
            [DispId(0)]
            set
            {
                base.FieldINFO = value;
                if (value != null &&
                    value.Length >= 4)
                {
                    byte[] byBuffer = new byte[2];

                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    WidthPixel = FieldINFO[2];

                    HeightPixel = FieldINFO[3];

                    BitmapArray = new byte[value.Length - 4];
                    for (int i = 4; i < value.Length; ++i)
                    {
                        BitmapArray[i-4] = value[i];
                    }
                }
            }
        }
		#endregion

		#region operations

		[DispId(52)]
		public new String ToString()
		{
			return "ResponseColorIconRGB";
		}
        /// <summary>
        /// Creating a ResponseColorIconRGB first gives the copy the response FT and FC. The copied
        /// INFO goes through this class's setter, so BitmapArray is rebuilt as well.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ResponseColorIconRGB obj = new ResponseColorIconRGB();
            byte[] byPD = null;
            if (this.FieldPD != null)
            {
                byPD = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; ++i)
                {
                    byPD[i] = this.FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (this.FieldINFO != null)
            {
                byInfo = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; ++i)
                {
                    byInfo[i] = this.FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }
		#endregion
	}

    /// <summary>
    /// Same layout, Init and decode as the response variant; only FT differs.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("F5590B48-37DD-4877-B80F-CE56671F814D")]
    public class ExecuteColorIconRGB : ColorIconRGB, IMessage, IParse
    {
        #region operations
        public ExecuteColorIconRGB()
        {
            FieldFT = (byte)CommandType.Execute;
            FieldFC = new byte[] { 108 };
            FieldPD = new byte[] { 5, 0, 0 };
        }

        public ExecuteColorIconRGB(UInt16 iconProgressiveIndex,
            byte widthPixel, byte heightPixel, byte[] bitmapArray)
            : this()
        {
            Init((Int16)iconProgressiveIndex, widthPixel,
                heightPixel, ref bitmapArray);
        }

        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex,
            byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
        {
            Int64 lBitmapArrayLength = 0;
            // The sum is computed in int from bytes and can reach 255*255*3+4 = 195079. Only its
            // low 16 bits are written into PD.
            Int64 lPDLength = widthPixel * heightPixel * 3 + 4;
            if (bitmapArray != null)
            {
                lBitmapArrayLength = bitmapArray.Length;
            }
            FieldPD = new byte[] { 5, (byte)(lPDLength >> 8), (byte)lPDLength };
            byte[] byInfo = new byte[4 + lBitmapArrayLength];
            byInfo[0] = (byte)(iconProgressiveIndex >> 8);
            byInfo[1] = (byte)(iconProgressiveIndex);
            byInfo[2] = widthPixel;
            byInfo[3] = heightPixel;
            for (int i = 0; i < lBitmapArrayLength; ++i)
            {
                byInfo[4 + i] = bitmapArray[i];
            }
            base.FieldINFO = byInfo;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }

        #endregion

        #region attributes

        /// <summary>
        /// Decodes like the response setter; Clone relies on it to rebuild the copy's index, size
        /// and pixel bytes.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            [DispId(0)]
            get
            {
                return base.FieldINFO;
            }
            [DispId(0)]
            set
            {
                base.FieldINFO = value;
                if (value != null &&
                    value.Length >= 4)
                {
                    byte[] byBuffer = new byte[2];

                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    WidthPixel = FieldINFO[2];

                    HeightPixel = FieldINFO[3];

                    BitmapArray = new byte[value.Length - 4];
                    for (int i = 4; i < value.Length; ++i)
                    {
                        BitmapArray[i - 4] = value[i];
                    }
                }
            }
        }
        #endregion

        #region operations

        [DispId(52)]
        public new String ToString()
        {
            return "ExecuteColorIconRGB";
        }
        /// <summary>
        /// Copies PD and INFO onto a new ExecuteColorIconRGB, whose constructor supplies the
        /// execute FT and FC.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteColorIconRGB obj = new ExecuteColorIconRGB();
            byte[] byPD = null;
            if (this.FieldPD != null)
            {
                byPD = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; ++i)
                {
                    byPD[i] = this.FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (this.FieldINFO != null)
            {
                byInfo = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; ++i)
                {
                    byInfo[i] = this.FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }
        #endregion
    }
}
