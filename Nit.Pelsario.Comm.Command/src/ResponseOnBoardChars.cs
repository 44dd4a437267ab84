/*
 * Builds a reply with frame type 127, function code 0x76, PD bytes 0x05, 0x00, 0x21 and a 33-byte
 * INFO made of one table byte and 32 presence bytes. It differs from ExecuteOnBoardChars only in
 * frame type and name.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ResponseOnBoardChars.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("14AC1C21-2FF9-49ca-BD6F-904854687856")]
	public class ResponseOnBoardChars : OnBoardChars, IMessage, IParse
	{
		#region Construct
		
		/// <summary>
		/// Description of ResponseOnBoardChars.
		/// </summary>
		public ResponseOnBoardChars() : base()
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x76 };
			FieldPD = new byte[]{ 0x05, 0x00, 0x21 };
			// Assigning through the OnBoardChars setter starts Table at 0 with 32 zero presence
			// bytes.
			FieldINFO = new byte[33];
		}
		
		/// <summary>
		/// Description of ResponseOnBoardChars.
		/// </summary>
		public ResponseOnBoardChars( Byte table, byte[] bitwiseCharPresence ) : this()
		{
			Init( table, bitwiseCharPresence );
		}
		
		[DispIdAttribute(50)]
		new public void Init( byte table, byte[] bitwiseCharPresence )
		{
			// FT is not rewritten here and stays 127 from the constructor.
			FieldFC = new byte[]{ 0x76 };
			FieldPD = new byte[]{ 0x05, 0x00, 0x21 };
			byte[] info = new byte[33];
			info[0] = (Byte)table;
			// bitwiseCharPresence must be non-null and hold at most 32 bytes; longer arrays make
			// the copy throw. Missing trailing bytes stay zero.
			for( int i = 0 ; i < bitwiseCharPresence.Length ; i++ )
				info[i+1] = bitwiseCharPresence[i];
			FieldINFO = info;
		}
		
		#endregion
		
		#region IFrame Methods
		
		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "ResponseOnBoardChars";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			ResponseOnBoardChars msg = new ResponseOnBoardChars();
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
			// The setter on the copy rebuilds Table and the presence bytes from the copied INFO.
			msg.FieldINFO = data;

			return msg;
		}

		#endregion
	}
}
