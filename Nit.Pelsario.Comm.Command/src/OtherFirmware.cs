/*
 * Base message for firmware-image frames. As INFO is assigned, it is decoded into Index, Version,
 * Release, Build, a base address and trailing raw bytes. How much gets decoded depends on the INFO
 * length, so one-byte request frames and full data frames share the same setter.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of OtherFirmware.
	/// </summary>
	[GuidAttribute("D08C03B8-9004-4D9E-BE2F-C451474FC312")]
	public class OtherFirmware : Message, IMessage, IParse
	{
		#region Properties
		
		[DispIdAttribute(40)]
		public Byte Index
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(41)]
		public Byte Version
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(42)]
		public Byte Release
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(43)]
		public Byte Build
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(44)]
		public UInt32 BaseAddr
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(45)]
		public byte[] RowData
		{
			get;
			internal set;
		}

		[DispIdAttribute(46)]
		override public byte[] FieldINFO {
			get { return base.FieldINFO; }
			set { 
				base.FieldINFO = value;
				// Lengths 4 to 7 set only the four byte-sized properties. Lengths 2 and 3, empty
				// and null set nothing. Any property not reached keeps its earlier value.
				if( value != null && value.Length >= 4 )
				{
					Index = FieldINFO[0];
					Version = FieldINFO[1];
					Release = FieldINFO[2];
					Build = FieldINFO[3];
					if( value.Length >= 8 )
					{
						// Bytes 4 to 7 are reversed into a little-endian buffer, so BitConverter
						// on a little-endian machine reads them big-endian: 00 01 02 03 gives
						// 0x00010203.
						byte[] bytesBaseAddr = new byte[4];
						bytesBaseAddr[3] = FieldINFO[4];
						bytesBaseAddr[2] = FieldINFO[5];
						bytesBaseAddr[1] = FieldINFO[6];
						bytesBaseAddr[0] = FieldINFO[7];
						BaseAddr = BitConverter.ToUInt32( bytesBaseAddr, 0 );
						// Everything after byte 7 becomes RowData; an 8-byte INFO yields an empty
						// array.
						byte[] bytesRawData = new byte[FieldINFO.Length-8];
						for( int i = 8 ; i < FieldINFO.Length ; i++ )
							bytesRawData[i-8] = FieldINFO[i];
						RowData = bytesRawData;
						return;
					}
				}
				else if( value != null && value.Length == 1 )
				{
					// A one-byte INFO, as AskOtherFirmware builds, sets only Index.
					Index = FieldINFO[0];
				}
			}
		}
		
		#endregion

		#region IMessage Methods

		[DispIdAttribute(47)]
		new public string ToString()
		{
			return "OtherFirmware";
		}

		[DispIdAttribute(48)]
		new public IMessage Clone()
		{
			OtherFirmware msg = new OtherFirmware();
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
