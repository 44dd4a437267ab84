using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
	/// <summary>
	/// Firmware and Hardware version (VVRRBB format)
	/// </summary>
	[
	Guid("04CE0463-EDFF-4f46-9B33-381F9828D402"), 
	ClassInterface(ClassInterfaceType.AutoDual)
	]
	public class VVRRBB
	{
		//private fields
		[ComVisible(false)]		private Nullable<byte> version;
		[ComVisible(false)]		private Nullable<byte> release;
		[ComVisible(false)]		private Nullable<byte> build;

		/// <summary>
		/// <see cref="System.Nullable"/>
		/// </summary>
		[ComVisible(false)]		
		public Nullable<byte> Version
		{
			set {		this.version = value;	}
			get {		return this.version;	}
		}
		/// <summary>
		/// Type of <see cref="System.Nullable"/>
		/// </summary>
		[
		DispId(35)
		]	
		public bool GetVersion(out byte ret)
		{
			if (version != null)
			{
				ret = version.Value;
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
		[ComVisible(false)]		
		public Nullable<byte> Release
		{
			set	{		this.release = value;	}
			get {		return this.release;	}
		}
		/// <summary>
		/// Type of <see cref="System.Nullable"/>
		/// </summary>
		[
		DispId(36)
		]
		public bool GetRelease(out byte ret)
		{
			if (release != null)
			{
				ret = release.Value;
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
		[ComVisible(false)]		
		public Nullable<byte> Build
		{
			set {		this.build = value;		}
			get {		return this.build;		}
		}
		/// <summary>
		/// Type of <see cref="System.Nullable"/>
		/// </summary>
		[
		DispId(37)
		]
		public bool GetBuild(out byte ret)
		{
			if (build != null)
			{
				ret = build.Value;
				return true;
			}
			else
			{
				ret = 0;
				return false;
			}
		}

		/// <summary>
		/// Default constructor
		/// </summary>
		public VVRRBB()
		{
			Init(null, null, null);
		}

		public VVRRBB(Nullable<byte> version, Nullable<byte> release, Nullable<byte> build)
		{
			Init(version, release, build);
		}

		[
		DispId(38)
		]
		public void Init(Nullable<byte> version, Nullable<byte> release, Nullable<byte> build)
		{
			this.version = version;
			this.release = release;
			this.build = build;
		}
	}
}
