/*
 * Carries the expected values that DeviceInformation compares a device against. ModObj and
 * DeviceState must match exactly, FwVersion is the bound for the device's firmware version, and
 * NoCheck selects which of these comparisons run. With the default constructor, ModObj and
 * DeviceState are 0, FwVersion is null and NoCheck is CheckAll.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
	/// <summary>
	/// Validation informations of the device
	/// </summary>
	[
	Guid("DCFB038F-3DD9-442b-BABC-5A416406071E"), 
	ClassInterface(ClassInterfaceType.AutoDual)
	]
	public class ValidationInfo
	{
		//private fields
		[ComVisible(false)]		private short modObj;
		[ComVisible(false)]		private VVRRBB fwVersion;
		[ComVisible(false)]		private byte deviceState;
		[ComVisible(false)]		private ValidationInfo.Check noCheck;

		[
		DispId(20)
		]
		public short ModObj
		{
			set {		this.modObj = value;	}
			get {		return this.modObj;		}
		}
		[
		DispId(21)
		]
		public VVRRBB FwVersion
		{
			set {		this.fwVersion = value;		}
			get {		return this.fwVersion;		}
		}
		[
		DispId(22)
		]
		public byte DeviceState
		{
			set {		this.deviceState = value;		}
			get {		return this.deviceState;		}
		}
		[
		Guid("082F3467-A524-4791-B097-722909BEE5A9")
		]
		public enum Check 
		{
			/// <summary>
			/// Members take the values 0 to 4 in this order, and Init casts a plain int to this
			/// enum, so a COM caller passes 0 for CheckAll and 4 for SkipAll. Reordering the
			/// members changes what existing callers ask for.
			/// </summary>
			CheckAll,
			SkipVersion,
			SkipVersionObjectModel,
			SkipStatus,
			SkipAll
		}

		[
		DispId(23)
		]
		public ValidationInfo.Check NoCheck
		{
			set { this.noCheck = value; }
			get { return this.noCheck; }
		}

		/// <summary>
		/// Default contructor
		/// </summary>
		public ValidationInfo()
		{
		}

		public ValidationInfo(short modObj, VVRRBB fwVersion, byte deviceState, int noCheck)
		{
			Init(modObj, fwVersion, deviceState, noCheck);
		}

		[
		DispId(24)
		]
		public void Init(short modObj, VVRRBB fwVersion, byte deviceState, int noCheck)
		{
			this.modObj = modObj;
			this.fwVersion = fwVersion;
			this.deviceState = deviceState;
			// The cast does not check the range. A value such as 7 is stored as given.
			this.noCheck = (ValidationInfo.Check)noCheck;
		}
	}
}
