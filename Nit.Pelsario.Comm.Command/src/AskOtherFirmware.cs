/*
 * Builds a request with frame type 126 and function code 0x7b. It is either empty, with PD 0x00,
 * or, after Init, names one index in a single INFO byte with PD 0x01. Init rewrites every field it
 * uses, so calling it again retargets an existing instance.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of AskOtherFirmware.
	/// </summary>
	[GuidAttribute("4835E3D1-3C4B-4821-9EC0-67ACA868EFBF")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskOtherFirmware : OtherFirmware, IMessage, IParse
	{
		#region Construct
		
		public AskOtherFirmware() : base()
		{
			FieldFT = 126;
			FieldFC = new byte[]{ 0x7b };
			FieldPD = new byte[]{ 0x00 };
		}
		
		public AskOtherFirmware( Byte index ) : this()
		{
			Init( index );
		}

		[DispIdAttribute(50)]
		public void Init( Byte index )
		{
			FieldFT = 126;
			FieldFC = new byte[]{ 0x7b };
			int infoLen = 1;
			// PD changes from 0x00 to 0x01 together with the one-byte INFO. The OtherFirmware
			// setter handles a length-1 INFO by setting only Index.
			FieldPD = new byte[]{ 0x01 };
			byte[] info = new byte[ infoLen ];
			info[0] = index;
			FieldINFO = info;
			Index = index;
		}
		
		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(51)]
		new public string ToString()
		{
			return "AskOtherFirmware";
		}

		[DispIdAttribute(52)]
		new public IMessage Clone()
		{
			// The clone gets Index back through the setter, because its copied INFO is one byte
			// long.
			AskOtherFirmware msg = new AskOtherFirmware();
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
