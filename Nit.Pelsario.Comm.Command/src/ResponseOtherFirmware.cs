/*
 * Builds a reply with frame type 127, function code 0x7b, PD 0x04 and a four-byte INFO of index,
 * version, release and build. Unlike ExecuteOtherFirmware it carries no base address or raw data,
 * so the OtherFirmware setter decodes only the first four properties.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ResponseOtherFirmware.
	/// </summary>
	[GuidAttribute("AD8093A3-E801-46D4-BAC5-4F1BE533E7C6")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseOtherFirmware : OtherFirmware, IMessage, IParse
	{
		#region Construct
		
		public ResponseOtherFirmware() : base()
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x7b };
			// The default instance sets no INFO, so its properties stay at their defaults until
			// Init runs or INFO is assigned.
			FieldPD = new byte[]{ 0x04 };
		}
		
		public ResponseOtherFirmware( Byte index, Byte version, Byte release, Byte build )
			: this()
		{
			Init( index, version, release, build );
		}

		[DispIdAttribute(50)]
		public void Init( Byte index, Byte version, Byte release, Byte build )
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x7b };
			FieldPD = new byte[]{ 0x04 };
			byte[] info = new byte[4];
			info[0] = index;
			info[1] = version;
			info[2] = release;
			info[3] = build;
			// The setter has already decoded these four bytes. BaseAddr and RowData keep any
			// earlier values, since a four-byte INFO never reaches them.
			FieldINFO = info;
			Index = index;
			Version = version;
			Release = release;
			Build = build;
		}

		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "ResponseOtherFirmware";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			ResponseOtherFirmware msg = new ResponseOtherFirmware();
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
