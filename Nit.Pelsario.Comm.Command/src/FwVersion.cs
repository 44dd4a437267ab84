/*
 * Base message for version frames. It exposes Version, Release and Build and fills them from the
 * first three INFO bytes whenever INFO is assigned. Subclasses set FT, FC and PD, and
 * ResponseFwVersionEx overrides the setter again to shift the layout by one byte.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of FwVersion.
	/// </summary>
	[GuidAttribute("60E82A70-7EC5-4cec-A333-C846066A3D68")]
	public class FwVersion : Message, IMessage, IParse
	{
		#region Properties
		
		[DispIdAttribute(40)]
		public byte Version
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(41)]
		public byte Release
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(42)]
		public byte Build
		{
			get;
			internal set;
		}
			
		[DispIdAttribute(43)]
		override public byte[] FieldINFO {
			get { return base.FieldINFO; }
			set { 
				base.FieldINFO = value;
				// Null and arrays shorter than three bytes still replace INFO but leave the three
				// properties unchanged. Bytes beyond the third are ignored here.
				if( value != null && value.Length >= 3 )
				{
					Version = FieldINFO[0];
					Release = FieldINFO[1];
					Build = FieldINFO[2];
				}
			}
		}
		
		#endregion
		
		#region IMessage Methods

		[DispIdAttribute(44)]
		new public string ToString()
		{
			return "FwVersion";
		}

		[DispIdAttribute(45)]
		new public IMessage Clone()
		{
			// FwVersion has no constructor of its own, so the copy's FT and FC are whatever
			// Message sets. Only PD and INFO are carried over.
			FwVersion msg = new FwVersion();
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
