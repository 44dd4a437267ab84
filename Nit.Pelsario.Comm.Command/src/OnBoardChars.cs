/*
 * Base message for character-table frames. Whenever INFO is assigned, byte 0 becomes Table and the
 * remaining bytes are copied into BitwiseCharpresence. Subclasses set FT, FC and PD and build the
 * 33-byte INFO.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of OnBoardChars.
	/// </summary>
	[GuidAttribute("566A12CD-32EC-4496-A08D-67FA19E05791")]
	public class OnBoardChars : Message, IMessage, IParse
	{
		public OnBoardChars() : base()
		{
		}
		
		#region Properties
		
		[DispIdAttribute(40)]
		public Byte Table
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(41)]
		public byte[] BitwiseCharpresence
		{
			get;
			internal set;
		}
		
		[DispIdAttribute(42)]
		override public byte[] FieldINFO {
			get { return base.FieldINFO; }
			set { 
				base.FieldINFO = value;
				// A one-byte INFO gives an empty BitwiseCharpresence. Null or empty INFO leaves
				// both properties as they were. For a 33-byte INFO, the copy holds bytes 1 to 32.
				if( value != null && value.Length >= 1 )
				{
					Table = FieldINFO[0];
					BitwiseCharpresence = new byte[value.Length-1];
					for( int i = 0 ; i < BitwiseCharpresence.Length ; i++ ) BitwiseCharpresence[i] = FieldINFO[i+1];
				}
			}
		}
		
		#endregion

		#region IMessage Methods

		[DispIdAttribute(43)]
		new public string ToString()
		{
			return "OnBoardChars";
		}

		[DispIdAttribute(44)]
		new public IMessage Clone()
		{
			// The copy's Table and presence bytes come from its own setter run on the copied INFO.
			OnBoardChars msg = new OnBoardChars();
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
