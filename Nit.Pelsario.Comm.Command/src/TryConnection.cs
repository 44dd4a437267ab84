/*
 * Base type for the TryConnection messages, with no fields of its own. Clone copies PD and INFO
 * element by element into a new instance and keeps null arrays null. This class sets no type or
 * code, so the copy has only what a new Message object starts with plus those arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("6D3960B2-5A69-43b4-81BD-FAC7178CC140")]
	public class TryConnection : Message, IMessage, IParse  
	{
		#region IMessage Members
		[DispId(40)]
		public new string ToString()
		{
			return "TryConnection"; 
		}


		[DispId(41)]
		public new IMessage Clone()
		{
			TryConnection msg = new TryConnection();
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
