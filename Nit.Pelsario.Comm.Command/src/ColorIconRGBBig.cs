/*
 * Builds and parses the large colour-icon message. It uses the small icon's scheme but with a
 * 6-byte INFO header: index, width and height as three 16-bit values, each high byte first,
 * followed by the pixel bytes. The ask variant sends only PD {0}. The response and execute
 * variants fill INFO and a three-byte PD either through Init or by decoding raw bytes in their
 * FieldINFO setter. ColorIconRGBBig's own setter already decodes all four properties, so the
 * derived setters and Init repeat that work, and Clone depends on it to restore the copy's
 * properties.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// 大图标
    /// </summary>
    [GuidAttribute("F3006F2D-8D38-432b-BD23-8F1C0BD03ABF")]
	public class ColorIconRGBBig: Message, IMessage, IParse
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
        /// Width is 16 bits here, unlike the one-byte width of the small icon, and is read from
        /// INFO bytes 2 and 3.
        /// </summary>
        [DispId(41)]
        public Int16 WidthPixel
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Height, read from INFO bytes 4 and 5.
        /// </summary>
        [DispId(42)]
        public Int16 HeightPixel
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Every INFO byte from offset 6 onward; empty when INFO is exactly six bytes.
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
		/// Needs at least six bytes. Null or shorter INFO is stored, but the four properties keep
		/// their previous values.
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
                if (value != null &&
                    value.Length >= 6)
                {
                    byte[] byBuffer = new byte[2];

                    // Each 16-bit field is assembled with its bytes swapped because BitConverter
                    // uses host order; on a little-endian host, bytes {0x00, 0x40} give 64. The
                    // same two-byte buffer is reused for all three fields, since each pair
                    // overwrites both slots.
                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[2];
                    byBuffer[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[4];
                    byBuffer[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(byBuffer, 0);

                    BitmapArray = new byte[value.Length - 6];
                    for (int i = 6; i < value.Length; ++i)
                    {
                        BitmapArray[i - 6] = value[i];
                    }
                }
			}
		}
		#endregion

		#region operations

		[DispId(45)]
		public new String ToString()
		{
			return "ColorIconRGBBig";
		}

        /// <summary>
        /// Deep-copies PD and INFO. The INFO setter on the new object re-decodes all four
        /// properties, while FT and FC come from the new instance's constructor.
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            ColorIconRGBBig obj = new ColorIconRGBBig();
            byte[] byPD = null;
            if (FieldPD != null)
            {
                byPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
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
    [GuidAttribute("2090AEA9-BB60-4414-800C-EBDFEDC0D9DB")]
	public class AskColorIconRGBBig: ColorIconRGBBig, IMessage, IParse
	{
		#region operations
		/// <summary>
		/// Ask variant with PD {0} and no INFO. Function code 112 is the same for all three
		/// variants.
		/// </summary>
		public AskColorIconRGBBig()
		{
			FieldFT = (byte)CommandType.Ask;
			FieldFC = new byte[]{112};
			FieldPD = new byte[]{0};
		}
		#endregion

		#region operations

		[DispId(50)]
		public new String ToString()
		{
			return "AskColorIconRGBBig";
		}
		/// <summary>
		/// Copies PD and INFO onto a new AskColorIconRGBBig, keeping the ask header set by its
		/// constructor.
		/// </summary>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskColorIconRGBBig obj = new AskColorIconRGBBig();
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

    [GuidAttribute("EEEDA868-98FA-432d-A109-74EC25B7EC2D")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseColorIconRGBBig: ColorIconRGBBig, IMessage, IParse
	{
		#region operations
		/// <summary>
		/// PD starts as {5, 0, 0} until Init writes the length.
		/// </summary>
		public ResponseColorIconRGBBig()
		{
			FieldFT = (byte)CommandType.Response;
			FieldFC = new byte[]{112};
			FieldPD = new byte[]{5, 0, 0};
		}

        /// <summary>
        /// All three values arrive as UInt16 and are cast to Int16, so anything above 32767 reads
        /// back negative. For example, width 40000 becomes -25536, though its two bytes on the wire
        /// stay 0x9C, 0x40.
        /// </summary>
        public ResponseColorIconRGBBig(UInt16 iconProgressiveIndex,
            UInt16 widthPixel, UInt16 heightPixel, byte[] bitmapArray)
            : this()
        {
            Init((Int16)iconProgressiveIndex, (Int16)widthPixel,
                (Int16)heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// The PD length is width*height*3+6, computed in int, and only its low 16 bits are kept:
        /// 64×64 gives 12294 = 0x3006, so PD is {5, 48, 6}. INFO is sized from the array actually
        /// passed, so the two match only when it holds width*height*3 bytes. A null array leaves
        /// INFO at the 6 header bytes.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex,
                    Int16 widthPixel, Int16 heightPixel,
                    ref byte[] bitmapArray)
        {
            Int64 lBitmapArrayLength = 0;
            Int64 lPDLength = widthPixel * heightPixel * 3 + 6;
            if (bitmapArray != null)
            {
                lBitmapArrayLength = bitmapArray.Length;
            }
            FieldPD = new byte[]{5, (byte)(lPDLength >> 8), (byte)lPDLength};
            byte[] byInfo = new byte[6 + lBitmapArrayLength];
            // Each field is written high byte first. Shifting a negative Int16 keeps the sign bits
            // and the byte cast keeps the low eight, so the wire bytes equal those of the original
            // UInt16.
            byInfo[0] = (byte)(iconProgressiveIndex >> 8);
            byInfo[1] = (byte)(iconProgressiveIndex);
            byInfo[2] = (byte)(widthPixel >> 8);
            byInfo[3] = (byte)(widthPixel);
            byInfo[4] = (byte)(heightPixel >> 8);
            byInfo[5] = (byte)(heightPixel);
            for (int i = 0; i < lBitmapArrayLength; ++i)
            {
                byInfo[6 + i] = bitmapArray[i];
            }
            // This assigns through ColorIconRGBBig's setter, which already decodes index, width,
            // height and a copied BitmapArray. The lines after it overwrite those with the
            // arguments, so BitmapArray ends up as the caller's array rather than that copy.
            base.FieldINFO = byInfo;
            IconProgressiveIndex = iconProgressiveIndex;
            WidthPixel = widthPixel;
            HeightPixel = heightPixel;
            BitmapArray = bitmapArray;
        }
		#endregion

		#region attributes

		/// <summary>
		/// base.FieldINFO runs the ColorIconRGBBig setter first, so assigning through this type
		/// decodes the same six header bytes and pixel bytes twice.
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
                    value.Length >= 6)
                {
                    byte[] byBuffer = new byte[2];

                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[2];
                    byBuffer[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[4];
                    byBuffer[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(byBuffer, 0);

                    BitmapArray = new byte[value.Length - 6];
                    for (int i = 6; i < value.Length; ++i)
                    {
                        BitmapArray[i - 6] = value[i];
                    }
                }
			}
		}
		#endregion

		#region operations

		[DispId(52)]
		public new String ToString()
		{
			return "ResponseColorIconRGBBig";
		}
		/// <summary>
		/// Copies PD and INFO onto a new ResponseColorIconRGBBig; the INFO setter then restores all
		/// four properties on the copy.
		/// </summary>
		[DispId(53)]
		public new IMessage Clone()
		{
			ResponseColorIconRGBBig obj = new ResponseColorIconRGBBig();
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

    /// <summary>
    /// Identical to the response variant apart from FT.
    /// </summary>
    [GuidAttribute("D0605008-D4C6-4f9f-B00F-E42D2B0C4177")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteColorIconRGBBig: ColorIconRGBBig, IMessage, IParse
	{
		#region operations
		public ExecuteColorIconRGBBig()
		{
			FieldFT = (byte)CommandType.Execute;
			FieldFC = new byte[]{112};
			FieldPD = new byte[]{5, 0, 0};
		}

        public ExecuteColorIconRGBBig(UInt16 iconProgressiveIndex,
            UInt16 widthPixel, UInt16 heightPixel, byte[] bitmapArray)
            : this()
        {
            Init((Int16)iconProgressiveIndex, (Int16)widthPixel,
                (Int16)heightPixel, ref bitmapArray);
        }

        /// <summary>
        /// Example: width 1 and height 1 with three pixel bytes give PD length 1*1*3+6 = 9, so PD
        /// is {5, 0, 9} and INFO is 6+3 = 9 bytes.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 iconProgressiveIndex,
            Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
        {
            Int64 lBitmapArrayLength = 0;
            Int64 lPDLength = widthPixel * heightPixel * 3 + 6;
            if (bitmapArray != null)
            {
                lBitmapArrayLength = bitmapArray.Length;
            }
            FieldPD = new byte[]{5, (byte)(lPDLength >> 8), (byte)lPDLength};
            byte[] byInfo = new byte[6 + lBitmapArrayLength];
            byInfo[0] = (byte)(iconProgressiveIndex >> 8);
            byInfo[1] = (byte)(iconProgressiveIndex);
            byInfo[2] = (byte)(widthPixel >> 8);
            byInfo[3] = (byte)(widthPixel);
            byInfo[4] = (byte)(heightPixel >> 8);
            byInfo[5] = (byte)(heightPixel);
            for (int i = 0; i < lBitmapArrayLength; ++i)
            {
                byInfo[6 + i] = bitmapArray[i];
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
		/// Decodes twice, as in the response variant. Input below six bytes changes nothing but the
		/// stored INFO.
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
                    value.Length >= 6)
                {
                    byte[] byBuffer = new byte[2];

                    byBuffer[1] = FieldINFO[0];
                    byBuffer[0] = FieldINFO[1];
                    IconProgressiveIndex = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[2];
                    byBuffer[0] = FieldINFO[3];
                    WidthPixel = BitConverter.ToInt16(byBuffer, 0);

                    byBuffer[1] = FieldINFO[4];
                    byBuffer[0] = FieldINFO[5];
                    HeightPixel = BitConverter.ToInt16(byBuffer, 0);

                    BitmapArray = new byte[value.Length - 6];
                    for (int i = 6; i < value.Length; ++i)
                    {
                        BitmapArray[i - 6] = value[i];
                    }
                }
			}
		}
		#endregion

		#region operations

		[DispId(52)]
		public new String ToString()
		{
			return "ExecuteColorIconRGBBig";
		}
		/// <summary>
		/// Copies PD and INFO onto a new ExecuteColorIconRGBBig, whose constructor supplies the
		/// execute FT and FC.
		/// </summary>
		[DispId(53)]
		public new IMessage Clone()
		{
			ExecuteColorIconRGBBig obj = new ExecuteColorIconRGBBig();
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
}
