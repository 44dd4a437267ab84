/*
 * Holds the values read back from one device, each kept nullable so that a value the device never
 * sent stays distinct from a real zero. DeviceInformation fills it from the session's response
 * messages and calls ResetFields to clear it when a session fails. The nullable properties are
 * hidden from COM, so COM clients read the same values through Get methods. Each Get method
 * returns false with zero when the value is unset.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
	/// <summary>
	/// Device informations
	/// </summary>
	[
	Guid("EFA97032-404E-4bb8-842E-3E85956D0755"), 
	ClassInterface(ClassInterfaceType.AutoDual)
	]
	public class DevInfoData
	{
		//private fields
		[ComVisible(false)]		private Nullable<short> modObj;
		/// <summary>
		/// Reference-typed version fields are null until a response sets them, so code reading
		/// FwVersion or HwVersion must check for null first, as DeviceInformation does before
		/// comparing versions.
		/// </summary>
		[ComVisible(false)]		private VVRRBB fwVersion;
		[ComVisible(false)]		private VVRRBB hwVersion;
		[ComVisible(false)]		private Nullable<byte> deviceState;
		[ComVisible(false)]		private Nullable<short> bufferSize;

		/// <summary>
		/// <see cref="System.Nullable"/>
		/// </summary>
		[ComVisible(false)]		public Nullable<short> ModObj
		{
			set {		this.modObj = value;	}
			get {		return this.modObj;		}
		}
		[
		DispId(10)
		]
		public bool GetModObj(out short ret)
		{
			// Both branches must assign ret, because it is an out parameter. The false result is
			// what tells a COM caller that the zero is a placeholder.
			if (modObj != null)
			{
				ret = modObj.Value;
				return true;
			}
			else
			{
				ret = 0;
				return false;
			}
		}

		[
		DispId(11)
		]
		public VVRRBB FwVersion
		{
			set {		this.fwVersion = value;	}
			get {		return this.fwVersion;	}
		}
		[
		DispId(12)
		]
		public VVRRBB HwVersion
		{
			set {		this.hwVersion = value;	}
			get {		return this.hwVersion;	}
		}

		/// <summary>
		/// <see cref="System.Nullable"/>
		/// </summary>
		[ComVisible(false)]		public Nullable<byte> DeviceState
		{
			set{		this.deviceState = value;	}
			get {		return this.deviceState;	}
		}
		[
		DispId(13)
		]
		public bool GetDeviceState(out byte ret)
		{
			if (deviceState != null)
			{
				ret = deviceState.Value;
				return true;
			}
			else
			{
				ret = 0;
				return false;
			}
		}

		/// <summary>
		/// <see cref="System.Nullable"/>
		/// </summary>
		[ComVisible(false)]		public Nullable<short> BufferSize
		{
			set	{		this.bufferSize = value;	}
			get {		return this.bufferSize;		}
		}
		/// <summary>
		/// Type of <see cref="System.Nullable"/>
		/// </summary>
		[
		DispId(14)
		]
		public bool GetBufferSize(out short ret)
		{
			if (bufferSize != null)
			{
				ret = bufferSize.Value;
				return true;
			}
			else
			{
				ret = 0;
				return false;
			}
		}

		/// <summary>
		/// Default contructor, reset the values
		/// </summary>
		public DevInfoData()
		{
			// Fill members with default values
			ResetFields();
		}

		/// <summary>
		/// Reset the values
		/// </summary>
		[
		DispId(15)
		]
		public void ResetFields()
		{
			modObj = null;
			// The version fields are cleared to null rather than to an empty VVRRBB, so after a
			// reset the FwVersion and HwVersion properties hand null to COM clients.
			fwVersion = null;
			hwVersion = null;
			deviceState = null;
			bufferSize = null;
		}

	}
}
