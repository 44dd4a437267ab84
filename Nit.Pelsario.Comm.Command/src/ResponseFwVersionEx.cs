/*
 * Builds a reply with frame type 127, function code 0x81, PD 0x04 and four INFO bytes: device,
 * version, release and build. This shifts the three-byte FwVersion layout by one byte, so its
 * setter must correct what the inherited setter decodes.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ResponseFwVersionEx.
	/// </summary>
	[GuidAttribute("E146C08D-F297-49f0-9C1D-733160268A4A")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseFwVersionEx : FwVersion, IMessage, IParse
	{
		#region Properties

		[DispIdAttribute(50)]
		public Byte Device
		{
			get;
			// Device has a public setter, but changing it does not update FieldINFO.
			set;
		}

		[DispIdAttribute(51)]
		override public byte[] FieldINFO {
			get { return base.FieldINFO; }
			set { 
				// The FwVersion setter runs first and reads Version from byte 0; the lines below
				// then overwrite all three from bytes 1 to 3. A three-byte array keeps the
				// FwVersion reading and leaves Device unchanged.
				base.FieldINFO = value;
				if( value != null && value.Length >= 4 )
				{
					Device = this.FieldINFO[0];
					Version = this.FieldINFO[1];
					Release = this.FieldINFO[2];
					Build = this.FieldINFO[3];
				}
			}
		}

		#endregion

		#region Construct
		
		/// <summary>
		/// Description of ResponseFwVersionEx.
		/// </summary>
		public ResponseFwVersionEx() : base()
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x81 };
			FieldPD = new byte[]{ 0x04 };
			// Writing through base reaches the FwVersion setter, so Version, Release and Build
			// become 0 while Device keeps its default.
			base.FieldINFO = new byte[4];
		}
		
		/// <summary>
		/// Description of ResponseFwVersionEx.
		/// </summary>
		public ResponseFwVersionEx( Byte device, Byte version, Byte release, Byte build ) : this()
		{
			Init( device, version, release, build );
		}
		
		[DispIdAttribute(52)]
		new public void Init( Byte device, Byte version, Byte release, Byte build )
		{
			FieldFT = 127;
			FieldFC = new byte[]{ 0x81 };
			FieldPD = new byte[]{ 0x04 };
			// Writing through base uses the FwVersion setter. Init(2, 1, 5, 9) therefore first
			// leaves Version 2, Release 1 and Build 5. The assignments below correct them to 1, 5
			// and 9 and set Device to 2.
			base.FieldINFO = new byte[] { device, version, release, build };
			Device = device;
			Version = version;
			Release = release;
			Build = build;
		}
		
		#endregion
		
		#region IFrame Methods
		
		[DispIdAttribute(53)]
		new public string ToString()
		{
			return "ResponseFwVersionEx";
		}

		[DispIdAttribute(54)]
		new public IMessage Clone()
		{
			// The copied INFO goes through the override, so the clone's Device and version fields
			// are decoded with the four-byte layout.
			ResponseFwVersionEx msg = new ResponseFwVersionEx();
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
