/*
 * Reports the outcome passed with every OnDeviceInformationResult event. Error holds the
 * communication failure or the first check that failed, IsValid summarises the validation, and
 * IsDowngrade is written only by the version comparison. ResetFields restores Valid, None and
 * false before each new result is built.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
	/// <summary>
	/// Validation result
	/// </summary>
	[
	Guid("3B6330D8-5177-47de-B0BC-2EA511EBA2C0"), 
	ClassInterface(ClassInterfaceType.AutoDual)
	]
	public class ValidationResult
	{
		//private fields
		[ComVisible(false)]		private ValidationResult.Validation isValid;
		[ComVisible(false)]		private DeviceInformation.DeviceError error;
		/// <summary>
		/// Set only when the device's major version equals the expected one. For example, device
		/// 2.5.1 against expected 2.4.9 gives true, because release 5 exceeds 4.
		/// </summary>
		[ComVisible(false)]		private bool isDowngrade;

		/// <summary>
		/// Validation enum
		/// </summary>
		[
		Guid("DD2701D2-C395-4341-BE69-B3349A548CBB")
		]
		public enum Validation
		{
			/// <summary>
			/// As the first member, Valid is 0, which is the default an enum field takes before
			/// ResetFields runs.
			/// </summary>
			Valid, 
			NotValid,
			NotRequested
		}
		[
		DispId(30)
		]
		public ValidationResult.Validation IsValid
		{
			set { this.isValid = value; }
			get { return this.isValid; }
		}
		[
		DispId(31)
		]
		public DeviceInformation.DeviceError Error
		{
			set { this.error = value; }
			get { return this.error; }
		}
		[
		DispId(32)
		]
		public bool IsDowngrade
		{
			set { this.isDowngrade = value; }
			get { return this.isDowngrade; }
		}
		/// <summary>
		/// Default contructor, reset values
		/// </summary>
		public ValidationResult()
		{
			ResetFields();
		}

		/// <summary>
		/// Rest the values
		/// </summary>
		[
		DispId(33)
		]
		public void ResetFields()
		{
			IsValid = ValidationResult.Validation.Valid;
			error = DeviceInformation.DeviceError.None;
			isDowngrade = false;
		}
	}
}
