/*
 * Base for the UsedFontDimension messages. Assigning FieldINFO stores the payload and, when it is
 * non-empty, copies its first byte into IncreasingValues, so null or empty leaves the previous
 * value. Clone copies PD and INFO into a new UsedFontDimension, which repeats that step; this
 * class sets no type or code itself.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("F179CD27-4C88-44d8-9451-5A84C38316A0"), ClassInterface(ClassInterfaceType.AutoDual)]
	public class UsedFontDimension : Message, IMessage, IParse  
	{
		#region IMessage Members
		[DispId(40)]
		public new byte IncreasingValues
		{
			get; 
			internal set;
		}

		[DispId(41)]
		public new byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				if(value != null && value.Length > 0)
				{
					this.IncreasingValues = this.FieldINFO[0];
				}
			}
		}


		[DispId(42)]
		public new string ToString()
		{
			return "UsedFontDimension"; 
		}


		[DispId(43)]
		public new IMessage Clone()
		{
			UsedFontDimension msg = new UsedFontDimension();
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
