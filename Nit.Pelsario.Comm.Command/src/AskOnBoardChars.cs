/*
 * Builds a request with frame type 126, function code 0x76 and a single 0x00 PD byte, and leaves
 * INFO unset. It inherits OnBoardChars, whose INFO setter splits off a first table byte from the
 * remaining presence bytes whenever INFO is assigned.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of AskOnBoardChars.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("F1E1ABAE-0A1A-42d1-A9B2-D63853B845D7")]
	public class AskOnBoardChars : OnBoardChars, IMessage, IParse
	{
		#region Construct
		
		public AskOnBoardChars() : base()
		{
			FieldFT = 126;
			FieldFC = new byte[]{ 0x76 };
			FieldPD = new byte[]{ 0x00 };
		}

		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(50)]
		new public string ToString()
		{
			return "AskOnBoardChars";
		}

		[DispIdAttribute(51)]
		new public IMessage Clone()
		{
			AskOnBoardChars msg = new AskOnBoardChars();
			byte[] data = null;
			if( this.FieldPD != null )
			{
				data = new byte[this.FieldPD.Length];
				for( int i = 0 ; i < this.FieldPD.Length ; i++ ) data[i] = this.FieldPD[i];
			} // endif
			msg.FieldPD = data;
			
			data = null;
			// Assigning INFO through the property lets the OnBoardChars setter rebuild Table and
			// BitwiseCharpresence on the clone.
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
