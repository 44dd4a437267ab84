/*
 * Builds the execute form of the ResetLanguage2Default message: type 125, code 0x07, one zero PD
 * byte and no INFO. Clone makes a new instance, so type and code come from this constructor, then
 * copies PD and INFO element by element. A null array in the source stays null in the copy.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("495BB86D-50BE-4572-9076-5E2BC8262BB7")]
	public class ExecuteResetLanguage2Default : ResetLanguage2Default, IMessage, IParse  
	{
		public ExecuteResetLanguage2Default() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x07}; // Represents the command code.
			this.FieldPD = new byte[] { 0x00 }; 
		}
		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteResetLanguage2Default"; 
		}


		[DispId(51)]
		public new IMessage Clone()
		{
			ExecuteResetLanguage2Default msg = new ExecuteResetLanguage2Default();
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
