/*
 * Plain message type with no constructor or fields of its own, so FT, FC and PD are left to
 * Message. It adds only a fixed name and a copy method.
 */
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of Go2Cfg.
	/// </summary>
	[GuidAttribute("F7A2CC45-5992-4fc8-A0B3-D6CFA2ACCA77")]
	public class Go2Cfg : Message, IMessage, IParse
	{
		#region IMessage Methods

		[DispIdAttribute(40)]
		new public string ToString()
		{
			return "Go2Cfg";
		}

		[DispIdAttribute(41)]
		new public IMessage Clone()
		{
			// Only PD and INFO are copied, each into a new array. FT and FC come from the new
			// instance's defaults.
			Go2Cfg msg = new Go2Cfg();
			byte[] data = null;
			if( this.FieldPD != null )
			{
				data = new byte[this.FieldPD.Length];
				for( int i = 0 ; i < this.FieldPD.Length ; i++ ) data[i] = this.FieldPD[i];
			} // endif
			msg.FieldPD = data;
			
			data = null;
			if( this.FieldINFO != null )
			{
				data = new byte[this.FieldINFO.Length];
				for( int i = 0 ; i < this.FieldINFO.Length ; i++ ) data[i] = this.FieldINFO[i];
			} // endif
			msg.FieldINFO = data;
			
			return msg;
		}
		
		#endregion
	}
}
