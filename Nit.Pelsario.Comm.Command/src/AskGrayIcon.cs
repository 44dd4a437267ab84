/*
 * Builds the request form of the gray-icon message: type 126, code 0x6B, one zero PD byte and no
 * INFO. Clone starts from a new instance, so type and code come from this constructor, then copies
 * PD and INFO byte by byte.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("5830F199-B709-450b-84BE-CFC08186E8AF")]
	public class AskGrayIcon : GrayIcon, IMessage, IParse  
	{
		public AskGrayIcon() 
		{
			this.FieldFT = 126; // Represents the command type.
			this.FieldFC = new byte[] {0x6B}; // Represents the command code.
			this.FieldPD = new byte[] { 0x00 }; 
		}
		#region IMessage Members
		[DispId(50)]
		public new string ToString()
		{
			return "AskGrayIcon"; 
		}
		[DispId(51)]
		public new IMessage Clone()
		{
			AskGrayIcon msg = new AskGrayIcon();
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
			// A null source INFO stays null. A copy of four or more bytes also goes through
			// GrayIcon's setter, which refreshes the index, width and height.
			msg.FieldINFO = fieldINFO;
			return msg;
		}
		#endregion
	}
}
