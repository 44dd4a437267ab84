/*
 * Base for the language messages. Assigning FieldINFO stores the payload and, when it is
 * non-empty, copies its first byte into ProgrInsideGroupCode; null or empty leaves the old value.
 * Clone copies PD and INFO into a plain Language, and this class sets no type or code of its own.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("28F560AE-1866-4221-954C-7A3B01256988")]
	public class Language : Message, IMessage, IParse  
	{
		#region IMessage Members
		[DispId(40)]
		public new byte ProgrInsideGroupCode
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
					this.ProgrInsideGroupCode = this.FieldINFO[0];
				}
			}
		}


		[DispId(42)]
		public new string ToString()
		{
			return "Language"; 
		}


		[DispId(43)]
		public new IMessage Clone()
		{
			Language msg = new Language();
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
