/*
 * Builds a command with frame type 125 and function code 0x7b that carries an index, version,
 * release, build, a 32-bit base address and a block of raw bytes. Init lays these out big-endian
 * in INFO and records the INFO length in PD. It then sets the OtherFirmware properties, which the
 * inherited setter has already decoded from that INFO.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ExecuteOtherFirmware.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[GuidAttribute("55322296-F1B9-45CB-9281-8C5EA7269800")]
	public class ExecuteOtherFirmware : OtherFirmware, IMessage, IParse
	{
		#region Construct
		
		public ExecuteOtherFirmware() : base()
		{
			FieldFT = 125;
			FieldFC = new byte[] { 0x7b };
			// Until Init runs, PD holds only the 0x07 byte, with no length bytes after it.
			FieldPD = new byte[] { 0x07 };
		}
		
		public ExecuteOtherFirmware( Byte index, Byte version, Byte release, Byte build, UInt32 baseaddr, byte[] rowdata )
			: this()
		{
			Init( index, version, release, build, baseaddr, rowdata );
		}
		
		[DispIdAttribute(50)]
		public void Init( Byte index, Byte version, Byte release, Byte build, UInt32 baseaddr, byte[] rowdata )
		{
			int rowdataLen = 0;
			if( rowdata != null ) rowdataLen = rowdata.Length;
			// The eight fixed header bytes come before the raw data, and a null rowdata counts as
			// zero length.
			int infoLen = 8 + rowdataLen;
			FieldFT = 125;
			FieldFC = new byte[] { 0x7b };
			// PD is 0x07 followed by infoLen as four big-endian bytes. With 16 bytes of rowdata,
			// infoLen is 24 and PD is 07 00 00 00 18.
			FieldPD = new byte[] { 0x07,
				(byte)(infoLen>>24),(byte)(infoLen>>16),(byte)(infoLen>>8),(byte)(infoLen) };
			byte[] info = new byte[infoLen];
			info[0] = index;
			info[1] = version;
			info[2] = release;
			info[3] = build;
			// The base address is written most significant byte first, so 0x08001000 becomes 08 00
			// 10 00 in info[4..7].
			info[4] = (byte)(baseaddr>>24);
			info[5] = (byte)(baseaddr>>16);
			info[6] = (byte)(baseaddr>>8);
			info[7] = (byte)(baseaddr);
			for( int i = 0 ; i < rowdataLen ; i++ ) info[8+i] = rowdata[i];
			FieldINFO = info;
			Index = index;
			Version = version;
			Release = release;
			Build = build;
			BaseAddr = baseaddr;
			// RowData ends up as the caller's array, or null when rowdata is null. This replaces
			// the copy the setter made from INFO.
			RowData = rowdata;
		}
		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "ExecuteOtherFirmware";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			ExecuteOtherFirmware msg = new ExecuteOtherFirmware();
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
