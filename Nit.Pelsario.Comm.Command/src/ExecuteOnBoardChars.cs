/*
 * Builds a command with frame type 125, function code 0x76, PD bytes 0x05, 0x00, 0x21 and a
 * 33-byte INFO made of one table byte followed by 32 presence bytes. Every assignment goes through
 * the OnBoardChars setter, which keeps Table and BitwiseCharpresence in step with the array.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ExecuteOnBoardChars.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("0577F77B-5724-49f8-A67D-A0102FD35204")]
	public class ExecuteOnBoardChars : OnBoardChars, IMessage, IParse
	{
		#region Construct
		
		/// <summary>
		/// Description of ExecuteOnBoardChars.
		/// </summary>
		public ExecuteOnBoardChars() : base()
		{
			FieldFT = 125;
			FieldFC = new byte[]{ 0x76 };
			FieldPD = new byte[]{ 0x05, 0x00, 0x21 };
			// The setter runs here too, so a new instance starts with Table 0 and 32 zero presence
			// bytes.
			FieldINFO = new byte[33];
		}
		
		/// <summary>
		/// Description of ExecuteOnBoardChars.
		/// </summary>
		public ExecuteOnBoardChars( Byte table, byte[] bitwiseCharPresence ) : this()
		{
			Init( table, bitwiseCharPresence );
		}
		
		[DispIdAttribute(50)]
		new public void Init( byte table, byte[] bitwiseCharPresence )
		{
			// FT is not set here; it keeps the 125 from the constructor.
			FieldFC = new byte[]{ 0x76 };
			// The last PD byte, 0x21, equals 33, the length of the INFO built below.
			FieldPD = new byte[]{ 0x05, 0x00, 0x21 };
			byte[] info = new byte[33];
			info[0] = (Byte)table;
			// bitwiseCharPresence must be non-null and hold at most 32 bytes; longer arrays make
			// the copy throw. A shorter array leaves the tail zero: with 4 bytes, info[1..4] are
			// filled and info[5..32] stay 0.
			for( int i = 0 ; i < bitwiseCharPresence.Length ; i++ )
				info[i+1] = bitwiseCharPresence[i];
			FieldINFO = info;
		}
		
		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "ExecuteOnBoardChars";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			// The copied INFO passes through the setter, which rebuilds Table and the presence
			// bytes on the clone.
			ExecuteOnBoardChars msg = new ExecuteOnBoardChars();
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
