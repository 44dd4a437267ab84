/*
 * Base type for the ResetLanguage2Default messages, with no fields of its own. Clone copies PD and
 * INFO element by element into a new instance and keeps null arrays null. This class sets no type
 * or code, so the copy has only what a new Message object starts with plus those two arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("33E04E9F-1FF2-424f-BB1B-905377F9060D")]
	public class ResetLanguage2Default : Message, IMessage, IParse  
	{
		#region IMessage Members
		[DispId(40)]
		public new string ToString()
		{
			return "ResetLanguage2Default"; 
		}


		[DispId(41)]
		public new IMessage Clone()
		{
			ResetLanguage2Default msg = new ResetLanguage2Default();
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
