/*
 * Builds a request with frame type 126, function code 0x7b and a single 0x00 PD byte, and sets no
 * INFO of its own. Any INFO assigned later is decoded by the OtherFirmware setter. Its FT, FC and
 * PD match those of a default-constructed AskOtherFirmware.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of AskAllOtherFirmware.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("0FF11726-6259-4ADF-8C87-937736DA9972")]
	public class AskAllOtherFirmware : OtherFirmware, IMessage, IParse
	{
		#region Construct
		
		public AskAllOtherFirmware() : base()
		{
			FieldFT = 126;
			FieldFC = new byte[]{ 0x7b };
			FieldPD = new byte[]{ 0x00 };
		}

		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(50)]
		new public string ToString()
		{
			return "AskAllOtherFirmware";
		}

		[DispIdAttribute(51)]
		new public IMessage Clone()
		{
			// The new instance supplies FT and FC from its constructor. Only PD and INFO are
			// copied, element by element, so the clone shares neither array with this message.
			AskAllOtherFirmware msg = new AskAllOtherFirmware();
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
			}
			msg.FieldINFO = data;
			
			return msg;
		}
		
		#endregion

	}
}
