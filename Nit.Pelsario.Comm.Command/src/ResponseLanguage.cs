/*
 * Builds the response form of the language message, type 127 and code 0x61, carrying the one-byte
 * code in INFO. Init rewrites type, code, PD and INFO together. Clone copies PD and INFO into a
 * fresh instance whose type and code come from the constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("C86D11CB-BACB-4b7f-8495-B8A105C32003"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseLanguage : Language, IMessage, IParse  
	{
		public ResponseLanguage() 
		{
			this.FieldFT = 127; // Represents the command type.
			this.FieldFC = new byte[] {0x61}; // Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			// Language's setter makes ProgrInsideGroupCode 0 for a default instance.
			this.FieldINFO = new byte[]{0};
		}
		/// <summary>
		/// this() runs before Init, so the given code replaces the default; passing 5 leaves INFO
		/// {5} and ProgrInsideGroupCode 5.
		/// </summary>
		public ResponseLanguage(byte progrInsideGroupCode):this()
		{
			this.Init(progrInsideGroupCode);
		}
		#region IMessage Members
		[DispId(50)]
		public void Init(byte progrInsideGroupCode) 
		{
			this.FieldFT = 127; // Represents the command type.
			this.FieldFC = new byte[] {0x61}; // Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			byte[] info = new byte[1]; 
			info[0] = progrInsideGroupCode;
			this.FieldINFO = info;
			this.ProgrInsideGroupCode = progrInsideGroupCode;
		}
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseLanguage"; 
		}


		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseLanguage msg = new ResponseLanguage();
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
			// The INFO copy goes through Language's setter, which restores ProgrInsideGroupCode on
			// the clone.
			msg.FieldINFO = fieldINFO;
			return msg;
		}
		#endregion

	}
}
