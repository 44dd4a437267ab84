/*
 * Builds the execute form of the language message, type 125 and code 0x61. Its one-byte INFO
 * carries the value also held in ProgrInsideGroupCode. Init rewrites type, code, PD and INFO
 * together, and Clone copies PD and INFO into a fresh instance.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// The class for the execute language function.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("18B0FBD0-8CE6-4b9e-8BAB-3BF3D7349286")]
	public class ExecuteLanguage : Language, IMessage, IParse  
	{
		public ExecuteLanguage() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x61}; // Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			// This goes through Language's setter, so a default instance reports
			// ProgrInsideGroupCode 0.
			this.FieldINFO = new byte[]{0};
		}
		/// <summary>
		/// this() runs first, so Init then replaces the default zero INFO; passing 3 gives INFO {3}
		/// and ProgrInsideGroupCode 3.
		/// </summary>
		public ExecuteLanguage(byte progrInsideGroupCode):this()
		{
			this.Init(progrInsideGroupCode);
		}
		#region IMessage Members
		[DispId(50)]
		public void Init(byte progrInsideGroupCode) 
		{
			// Type and code are reset here as well, so Init rewrites the whole header, whatever
			// the instance held before.
			this.FieldFT = 125; // Represents the command type.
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
			return "ExecuteLanguage";
		}


		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteLanguage msg = new ExecuteLanguage();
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
