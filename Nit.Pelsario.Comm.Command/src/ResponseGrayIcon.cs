/*
 * Builds the response form of the gray-icon message, type 127 and code 0x6B. Its INFO holds a
 * big-endian icon index, width, height and the bitmap bytes. Init encodes these and sets the
 * properties directly, while assigning FieldINFO decodes them back, including a copy of the
 * bitmap. Clone copies PD and INFO, so the clone's properties come from decoding.
 */
using System;
using System.Runtime.InteropServices;
namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("E361EEF7-3681-48a6-8ACB-03C9D291FCE1")]
	public class ResponseGrayIcon : GrayIcon, IMessage, IParse 
	{
		public ResponseGrayIcon() 
		{
			this.FieldFT = 127; // Represents the command type.
			this.FieldFC = new byte[] {0x6B}; // Represents the command code.
			this.FieldPD = new byte[] { 0x05, 0, 0}; 
		}
		public ResponseGrayIcon(ushort iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray):this()
		{
			// A ushort index above 32767 becomes negative as a short, but the same bits are
			// written, so 40000 still encodes as 0x9C, 0x40.
			this.Init((short)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
		}
		#region IMessage Members
		[DispId(50)]
		public void Init(short iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
		{
			long bitmapArrayLenght = 0;
			// PD length is width times height plus the four header bytes: 16 × 16 gives 260, sent
			// as 0x01, 0x04. It is taken from the dimensions, not from bitmapArray, so it equals
			// INFO's length only when the array holds exactly width × height bytes.
			UInt16 pDlength = (UInt16)(widthPixel * heightPixel + 4);
			if(bitmapArray != null)
				bitmapArrayLenght = bitmapArray.Length;
			this.FieldFT = 127; // Represents the command type.
			this.FieldFC = new byte[] {0x6B}; // Represents the command code.
			this.FieldPD = new byte[] { 0x05, (byte)((ushort)pDlength>>8) , (byte)pDlength}; 
			byte[] info = new byte[4 + bitmapArrayLenght];
			info[0] = (byte)((ushort) iconProgressiveIndex >> 8);
			info[1] = (byte)((ushort)iconProgressiveIndex);
			info[2] = widthPixel;
			info[3] = heightPixel;
			for(int i = 0; i < bitmapArrayLenght; i++)
			{
				//Copy all the bitmap array data
				info[4 + i] = bitmapArray[i];
			}
			// Writing base.FieldINFO skips the decoding setter, so the properties are set below.
			// BitmapArray keeps the caller's own array rather than a copy.
			base.FieldINFO = info;
			this.IconProgressiveIndex = iconProgressiveIndex;
			this.WidthPixel = widthPixel;
			this.HeightPixel = heightPixel;
			this.BitmapArray = bitmapArray;
		}
		[DispId(51)]
		public new byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if(value != null && value.Length >= 4 )
				{
					byte[] support = new byte[2];
					support[1] = this.FieldINFO[0];
					support[0] = this.FieldINFO[1];
					this.IconProgressiveIndex = BitConverter.ToInt16(support,0);
					this.WidthPixel = this.FieldINFO[2];
					this.HeightPixel = this.FieldINFO[3];
					// A payload of exactly four bytes yields an empty BitmapArray.
					this.BitmapArray = new byte[this.FieldINFO.Length - 4];
					for(int i = 4; i < this.FieldINFO.Length; i++)
					{
						this.BitmapArray[i-4] = this.FieldINFO[i];
					}
				}
			}
		}
		[DispId(52)]
		public new string ToString()
		{
			return "ResponseGrayIcon"; 
		}
		[DispId(53)]
		public new IMessage Clone()
		{
			ResponseGrayIcon msg = new ResponseGrayIcon();
			//Copy members
			byte[] fieldPD = null;
			if(this.FieldPD != null )
			{
				fieldPD = new byte[this.FieldPD.Length];
				for(int i = 0; i < this.FieldPD.Length; i++)
				{
					fieldPD[i] = this.FieldPD[i];
				}
			}
			msg.FieldPD = fieldPD;
			byte[] fieldINFO = null;
			if(this.FieldINFO != null)
			{
				fieldINFO = new byte[this.FieldINFO.Length];
				for(int i = 0; i < this.FieldINFO.Length; i++)
				{
					fieldINFO[i] = this.FieldINFO[i];
				}
			}
			msg.FieldINFO = fieldINFO;
			return msg;
		}
		#endregion
	}
}
