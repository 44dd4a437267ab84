/*
 * Builds a reply with frame type 127, function code 0x81, PD 0x03 and three INFO bytes holding
 * version, release and build. Both the setter inherited from FwVersion and Init set the
 * properties, so they match the array after either path.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ResponseFwVersion.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("380615B3-C548-437f-B055-505A4752B461")]
	public class ResponseFwVersion : FwVersion, IMessage, IParse
	{
		#region Construct
		
		/// <summary>
		/// Description of ResponseFwVersion.
		/// </summary>
		public ResponseFwVersion() : base()
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x81 };
			FieldPD = new byte[]{ 0x03 };
			// Running the setter here starts Version, Release and Build at 0.
			FieldINFO = new byte[3];
		}
		
		/// <summary>
		/// Description of ResponseFwVersion.
		/// </summary>
		public ResponseFwVersion( Byte version, Byte release, Byte build ) : this()
		{
			Init( version, release, build );
		}
		
		[DispIdAttribute(50)]
		public void Init( Byte version, Byte release, Byte build )
		{
			// Init also rewrites FT, FC and PD, so it can reset a reused instance. The explicit
			// property assignments below repeat what the setter has just done.
			FieldFT = 127;
			FieldFC = new byte[]{ 0x81 };
			FieldPD = new byte[]{ 0x03 };
			FieldINFO = new byte[] { version, release, build };
			Version = version;
			Release = release;
			Build = build;
		}
		
		#endregion
		
		#region IFrame Methods
		
		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "ResponseFwVersion";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			// The constructor supplies FT and FC, and the copied INFO passes through the setter to
			// restore the three properties.
			ResponseFwVersion msg = new ResponseFwVersion();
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
