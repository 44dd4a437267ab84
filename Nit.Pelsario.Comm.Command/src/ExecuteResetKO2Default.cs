/*
 * Builds the execute form of the ResetKO2Default message: type 125, code 0x06, one zero PD byte
 * and no INFO. Clone makes a new instance, so type and code come from this constructor, then
 * copies PD and INFO element by element. A null array in the source stays null in the copy.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("CBB90549-8045-48d0-949B-426D706673FB"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteResetKO2Default : ResetKO2Default, IMessage, IParse  
	{
		public ExecuteResetKO2Default() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x06}; // Represents the command code.
			this.FieldPD = new byte[] { 0x00 }; 
		}
		#region IMessage Members

		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteResetKO2Default"; 
		}


		[DispId(51)]
		public new IMessage Clone()
		{
			ExecuteResetKO2Default msg = new ExecuteResetKO2Default();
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
