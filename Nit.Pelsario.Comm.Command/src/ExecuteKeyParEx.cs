/*
 * Builds a command with frame type 125, function code 0x8d and PD 0x04, whose four INFO bytes are
 * device, KO_Progr, KPar and KVal in that order. Values reach the message in one of two ways. Init
 * writes both the array and the properties directly. The overridden FieldINFO setter reads them
 * back out of an assigned array, and Clone relies on this second path.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of ExecuteKeyParEx.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("8206133A-984E-47ba-B5CE-D86E5792B5E5")]
	public class ExecuteKeyParEx : KeyPar, IMessage, IParse
	{
		#region Properties

		/// <summary>
		/// Set only from INFO byte 0 or by Init. Changing it does not rewrite FieldINFO.
		/// </summary>
		[DispIdAttribute(50)]
		public Byte Device
		{
			get;
			internal set;
		}

		[DispIdAttribute(51)]
		override public byte[] FieldINFO {
			get { return base.FieldINFO; }
			set { 
				base.FieldINFO = value;
				// The KeyPar setter runs first. Null or arrays shorter than four bytes leave
				// Device and the three KeyPar values as they were.
				if( value != null && value.Length >= 4 )
				{
					Device = this.FieldINFO[0];
					KO_Progr = this.FieldINFO[1];
					KPar = this.FieldINFO[2];
					KVal = this.FieldINFO[3];
				}
			}
		}

		#endregion

		#region Construct

		/// <summary>
		/// Description of ExecuteKeyParEx.
		/// </summary>
		public ExecuteKeyParEx() : base()
		{
			FieldFT = 125;
			FieldFC = new byte[]{ 0x8d };
			FieldPD = new byte[]{ 0x04 };
			// Writing through base skips the override above, so Device is not read from this
			// zero-filled array.
			base.FieldINFO = new byte[4];
		}

		/// <summary>
		/// Description of ExecuteKeyParEx.
		/// </summary>
		public ExecuteKeyParEx( Byte device, Byte ko_Progr, Byte kPar, Byte kVal ) : this()
		{
			Init( device, ko_Progr, kPar, kVal );
		}

		[DispIdAttribute(52)]
		new public void Init( Byte device, Byte ko_Progr, Byte kPar, Byte kVal )
		{
			FieldFT = 125;
			FieldFC = new byte[] { 0x8d };
			FieldPD = new byte[] { 0x04 };
			base.FieldINFO = new byte[] { device, ko_Progr, kPar, kVal };
			Device = device;
			KO_Progr = ko_Progr;
			KPar = kPar;
			KVal = kVal;
		}

		#endregion

		#region IMessage

		[DispIdAttribute(53)]
		new public string ToString()
		{
			return "ExecuteKeyParEx";
		}

		[DispIdAttribute(54)]
		new public IMessage Clone()
		{
			ExecuteKeyParEx msg = new ExecuteKeyParEx();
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
