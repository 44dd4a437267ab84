/*
 * Builds the request form of the language message: type 126, code 0x61, one zero PD byte and no
 * INFO. Clone builds a fresh instance for type and code, then copies PD and INFO element by
 * element and keeps null arrays null.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("1FAD2C25-87A0-4178-AB7A-A9CE32C9FA32"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskLanguage : Language, IMessage, IParse  
	{
		public AskLanguage() 
		{
			this.FieldFT = 126; // Represents the command type.
			this.FieldFC = new byte[] {0x61}; // Represents the command code.
			this.FieldPD = new byte[] { 0x00 }; 
		}
		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "AskLanguage"; 
		}


		[DispId(51)]
		public new IMessage Clone()
		{
			AskLanguage msg = new AskLanguage();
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
			// Because this goes through Language's FieldINFO setter, a non-empty copy also sets
			// ProgrInsideGroupCode from its first byte.
			msg.FieldINFO = fieldINFO;
			return msg;
		}
		#endregion

	}
}
