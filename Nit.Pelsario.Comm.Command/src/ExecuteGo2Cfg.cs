/*
 * Builds the execute form of the Go2Cfg message without data: type 125, code 0x02 and a PD byte of
 * 0x00. ExecuteGo2CfgEx uses the same type and code, but with PD 0x01 and an INFO payload. Clone
 * gets type and code from a new instance and copies PD and INFO byte for byte, so a null array
 * stays null.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("0AA39239-4470-4a0a-B5B2-622E7E85D05A"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteGo2Cfg : Go2Cfg, IMessage, IParse  
	{
		public ExecuteGo2Cfg() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x02}; // Represents the command code.
			this.FieldPD = new byte[] { 0x00 }; 
		}
		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteGo2Cfg"; 
		}


		[DispId(51)]
		public new IMessage Clone()
		{
			ExecuteGo2Cfg msg = new ExecuteGo2Cfg();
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
