/*
 * Holds the fields shared by the gray-icon messages and parses them out of INFO. Assigning
 * FieldINFO stores the bytes; with at least four, it reads a big-endian 16-bit icon index, then
 * width and height. BitmapArray is not filled here. Clone copies PD and INFO into a new GrayIcon,
 * which parses them again.
 */
using System;
using System.Runtime.InteropServices;
namespace Nit.Pelsario.Comm.Command
{
	[Guid("9320432A-88C4-46ea-B497-7D9C2D7B8F1D")]
	public class GrayIcon : Message, IMessage, IParse  
	{
		#region IMessage Members
		[DispId(40)]
		public short IconProgressiveIndex
		{
			get;
			internal set;
		}
		[DispId(41)]
		public byte WidthPixel
		{
			get;
			internal set;
		}
		[DispId(42)]
		public byte HeightPixel
		{
			get;
			internal set;
		}
		[ DispId(43)]
		public byte[] BitmapArray
		{
			get;
			internal set;
		}
		[DispId(44)]
		public new byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				// Null or shorter payloads are still stored, but they leave the previous index,
				// width and height in place.
				if(value != null && value.Length >= 4 )
				{
					// Bytes 0 and 1 are swapped before BitConverter reads them, so on a
					// little-endian machine INFO {0x01, 0x02, ...} gives index 0x0102 = 258.
					byte[] support = new byte[2];
					support[1] = this.FieldINFO[0];
					support[0] = this.FieldINFO[1];
					this.IconProgressiveIndex = BitConverter.ToInt16(support,0);
					this.WidthPixel = this.FieldINFO[2];
					this.HeightPixel = this.FieldINFO[3];
				}
			}
		}
		[DispId(45)]
		public new string ToString()
		{
			return "GrayIcon"; 
		}
		[DispId(46)]
		public new IMessage Clone()
		{
			GrayIcon msg = new GrayIcon();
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
