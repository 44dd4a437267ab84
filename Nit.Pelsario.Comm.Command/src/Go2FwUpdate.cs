/*
 * Plain message type with no constructor or fields of its own. ExecuteGo2FwUpdate derives from it
 * and supplies the frame type and function code.
 */
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of Go2FwUpdate.
	/// </summary>
	[GuidAttribute("3A0B90DE-0917-45f9-82C4-97B18D7D0126")]
	public class Go2FwUpdate : Message, IMessage, IParse
	{
		#region IMessage Methods

		[DispIdAttribute(40)]
		new public string ToString()
		{
			return "Go2FwUpdate";
		}

		[DispIdAttribute(41)]
		new public IMessage Clone()
		{
			// PD and INFO are deep-copied into a new Go2FwUpdate, and a null array stays null.
			// Settings made by a subclass are not carried over.
			Go2FwUpdate msg = new Go2FwUpdate();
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
