/*
 * Builds the execute form of the UsedFontDimension message, type 125 and code 0x68, with a
 * one-byte INFO holding IncreasingValues. Init rewrites code, PD and INFO. Clone copies PD and
 * INFO into a fresh instance whose type and code come from the constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("F2C8AA3B-45E1-42a7-B367-9A2C2D1C24B9"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteUsedFontDimension : UsedFontDimension, IMessage, IParse  
	{
		public ExecuteUsedFontDimension() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x68}; // Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			// This is set through UsedFontDimension's setter, so IncreasingValues starts at 0.
			this.FieldINFO = new byte[]{0};
		}
		public ExecuteUsedFontDimension(byte increasingValues):this()
		{
			this.Init(increasingValues);
		}
		#region IMessage Members

		[DispId(50)]
		public void Init(byte increasingValues) 
		{
			// Init does not touch FieldFT, so the type is whatever the instance already holds,
			// which is 125 after construction.
			this.FieldFC = new byte[] {0x68}; // Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			byte[] info = new byte[1]; 
			info[0] = increasingValues;
			// The setter already copies info[0] into IncreasingValues; for example, Init(2) gives
			// INFO {2} and IncreasingValues 2.
			this.FieldINFO = info;
			this.IncreasingValues = increasingValues;
		}
		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteUsedFontDimension";
		}


		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteUsedFontDimension msg = new ExecuteUsedFontDimension();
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
