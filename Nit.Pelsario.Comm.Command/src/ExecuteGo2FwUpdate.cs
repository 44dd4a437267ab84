/*
 * Builds a command frame with type 125, function code 0x03 and a single 0x00 PD byte on top of the
 * plain Go2FwUpdate message, and sets no INFO.
 */
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ExecuteGo2FwUpdate.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("426A791E-7566-4e76-91A2-21FC2E3C7F08")]
	public class ExecuteGo2FwUpdate : Go2FwUpdate, IMessage, IParse
	{
		#region Construct

		public ExecuteGo2FwUpdate() : base()
		{
			FieldFT = 125;
			FieldFC = new byte[]{ 0x03 };
			FieldPD = new byte[]{ 0x00 };
		}

		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(50)]
		new public string ToString()
		{
			return "ExecuteGo2FwUpdate";
		}

		[DispIdAttribute(51)]
		new public IMessage Clone()
		{
			// The clone keeps FT 125 and FC 0x03 because its constructor sets them; the copy below
			// does not touch them. Only PD and INFO are duplicated, element by element.
			ExecuteGo2FwUpdate msg = new ExecuteGo2FwUpdate();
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
