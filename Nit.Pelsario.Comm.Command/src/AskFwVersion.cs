/*
 * Builds a version request with frame type 126, function code 0x81 and a PD of one 0x00 byte, and
 * sets no INFO. Any INFO assigned later, for example by Clone, goes through the FwVersion setter,
 * which fills Version, Release and Build once three bytes are present.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of AskFwVersion.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("9AE1483A-C183-48c5-99B8-80F55701C711")]
	public class AskFwVersion : FwVersion, IMessage, IParse
	{
		#region Construct
		
		public AskFwVersion() : base()
		{
			FieldFT = 126;
			FieldFC = new byte[]{ 0x81 };
			FieldPD = new byte[]{ 0x00 };
		}

		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(50)]
		new public string ToString()
		{
			return "AskFwVersion";
		}

		[DispIdAttribute(51)]
		new public IMessage Clone()
		{
			// A fresh instance supplies FT and FC. PD and INFO are deep-copied, and a null array
			// stays null.
			AskFwVersion msg = new AskFwVersion();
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
