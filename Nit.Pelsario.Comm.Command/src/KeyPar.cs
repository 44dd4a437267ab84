using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Header for Parameter message 
	/// </summary>
	[Guid("0BB719E8-2487-42a1-99BF-3EB07341F6D9")]
	public class KeyPar : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public KeyPar()
		{
		}
		/// <summary>
		/// KO_Progr field
		/// </summary>
		[DispId(40)]
		public byte KO_Progr
		{
            get;
            internal set;
		}
		/// <summary>
		/// KPar field
		/// </summary> 
		[DispId(41)]
		public byte KPar
		{
            get;
            internal set;
		}
		/// <summary>
		/// KVal field
		/// </summary>
		[DispId(42)]
		public byte KVal
		{
            get;
            internal set;
		}
		/// <summary>
		/// FieldINFO field
		/// </summary>
		[DispId(43)]
		public virtual byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set 
			{
				base.FieldINFO = value;
				if(value != null && value.Length >= 3)
				{
					KO_Progr = FieldINFO[0];
					KPar = FieldINFO[1];
					KVal = FieldINFO[2];
				}
			}
		}
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(44)]
		public new string ToString()
		{
			return "KeyPar";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(45)]
		public new IMessage Clone()
		{
			KeyPar result = new KeyPar();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}

	/// <summary>
	/// AskKeyPar message
	/// </summary>
	[Guid("C1C36BFD-B136-413b-A34A-276AECA1A226")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskKeyPar : Nit.Pelsario.Comm.Command.KeyPar, IMessage, IParse
	{
		/// <summary>
		/// AskKeyPar constructor
		/// </summary>
		public AskKeyPar()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.ASK;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x00;
			this.FieldPD = tmpPD;
		}
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(50)]
		public new string ToString()
		{
			return "AskKeyPar";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskKeyPar result = new AskKeyPar();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}

	/// <summary>
	/// AskKeyParEx message
	/// </summary>
	[Guid("A881E008-A23A-4b3d-A6A1-2671FE2F2480")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskKeyParEx : Nit.Pelsario.Comm.Command.KeyPar, IMessage, IParse
	{
		/// <summary>
		/// AskKeyParEx constructor
		/// </summary>
		public AskKeyParEx()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.ASK;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x02;
			this.FieldPD = tmpPD;
		}
		/// <summary>
		/// AskKeyParEx constructor
		/// </summary>
		/// <param name="ko_Progr">ko_Progr value</param>
		/// <param name="kPar">kPar value</param>
		public AskKeyParEx(byte ko_Progr, byte kPar):this()
		{
			Init(ko_Progr, kPar);
		}
        /// <summary>
        /// Initialize the message
        /// </summary>
        /// <param name="ko_Progr">ko_Progr value</param>
        /// <param name="kPar">kPar value</param>
        [DispId(52)]
        public void Init(byte ko_Progr, byte kPar)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Message.ASK;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x02;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[2];
			tmpINFO[0] = ko_Progr;
			tmpINFO[1] = kPar;
			this.FieldINFO = tmpINFO;
            this.KO_Progr = ko_Progr;
            this.KPar = kPar;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(50)]
		public new string ToString()
		{
			return "AskKeyParEx";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskKeyParEx result = new AskKeyParEx();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}

	/// <summary>
	/// ResponseKeyPar message
	/// </summary>
	[Guid("D4755674-4D5D-46f6-9FEA-FBF1F62E0199")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseKeyPar : Nit.Pelsario.Comm.Command.KeyPar, IMessage, IParse
	{
		/// <summary>
		/// ResponseKeyPar constructor
		/// </summary>
		public ResponseKeyPar()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.RESPONSE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x03;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[3];
			this.FieldINFO = tmpINFO;
		}
		/// <summary>
		/// ResponseKeyPar constructor
		/// </summary>
		/// <param name="ko_Progr">ko_Progr value</param>
		/// <param name="kPar">kPar value</param>
		/// <param name="kVal">kVal value</param>
		public ResponseKeyPar(byte ko_Progr, byte kPar, byte kVal):this()
		{
			Init(ko_Progr, kPar, kVal);
		}
        /// <summary>
        /// Initialize the message
        /// </summary>
        /// <param name="ko_Progr">ko_Progr value</param>
        /// <param name="kPar">kPar value</param>
        /// <param name="kVal">kVal value</param>
        [DispId(50)]
        public void Init(byte ko_Progr, byte kPar, byte kVal)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Message.RESPONSE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x03;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[3];
			tmpINFO[0] = ko_Progr;
			tmpINFO[1] = kPar;
			tmpINFO[2] = kVal;
			this.FieldINFO = tmpINFO;
            this.KO_Progr = ko_Progr;
            this.KPar = kPar;
            this.KVal = kVal;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseKeyPar";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseKeyPar result = new ResponseKeyPar();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}
	/// <summary>
	/// ResponseKeyParEx message
	/// </summary>
	[Guid("00D17DC6-9BF4-467e-AD65-E6C66C3B3A6C")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseKeyParEx : Nit.Pelsario.Comm.Command.KeyPar, IMessage, IParse
	{
		/// <summary>
		/// Device field
		/// </summary> 
		[DispId(50)]
		public byte Device
		{
            get;
            internal set;
		}

		/// <summary>
		/// FieldINFO field
		/// </summary>
		[DispId(51)]
		public byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set 
			{
				base.FieldINFO = value;
				if(value != null && value.Length >= 4)
				{
					Device = FieldINFO[0];
					KO_Progr = FieldINFO[1];
					KPar = FieldINFO[2];
					KVal  = FieldINFO[3];
				}
			}
		}
		/// <summary>
		/// ResponseKeyParEx constructor
		/// </summary>
		public ResponseKeyParEx()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.RESPONSE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x04;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[4];
			base.FieldINFO = tmpINFO;
		}
		/// <summary>
		/// ResponseKeyParEx constructor
		/// </summary>
		/// <param name="device">device value</param>
		/// <param name="ko_Progr">ko_Progr value</param>
		/// <param name="kPar">kPar value</param>
		/// <param name="kVal">kVal value</param>
		public ResponseKeyParEx(byte device, byte ko_Progr, byte kPar, byte kVal):this()
		{
			Init(device, ko_Progr, kPar, kVal);
		}
        /// <summary>
        /// Initialize the message
        /// </summary>
		/// <param name="device">device value</param>
		/// <param name="ko_Progr">ko_Progr value</param>
        /// <param name="kPar">kPar value</param>
        /// <param name="kVal">kVal value</param>
        [DispId(52)]
        public void Init(byte device, byte ko_Progr, byte kPar, byte kVal)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Message.RESPONSE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x04;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[4];
			tmpINFO[0] = device;
			tmpINFO[1] = ko_Progr;
			tmpINFO[2] = kPar;
			tmpINFO[3] = kVal;
			base.FieldINFO = tmpINFO;
            this.Device = device;
            this.KO_Progr = ko_Progr;
            this.KPar = kPar;
            this.KVal = kVal;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(53)]
		public new string ToString()
		{
			return "ResponseKeyParEx";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(54)]
		public new IMessage Clone()
		{
			ResponseKeyParEx result = new ResponseKeyParEx();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}

	/// <summary>
	/// ExecuteKeyPar message
	/// </summary>
	[Guid("46AD994E-9DF0-48de-B6AD-0A999A681422")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteKeyPar : Nit.Pelsario.Comm.Command.KeyPar, IMessage, IParse
	{
		/// <summary>
		/// ExecuteKeyPar constructor
		/// </summary>
		public ExecuteKeyPar()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.EXECUTE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x03;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[3];
			this.FieldINFO = tmpINFO;
		}
		/// <summary>
		/// ExecuteKeyPar constructor
		/// </summary>
		/// <param name="ko_Progr">ko_Progr value</param>
		/// <param name="kPar">kPar value</param>
		/// <param name="kVal">kVal value</param>
		public ExecuteKeyPar(byte ko_Progr, byte kPar, byte kVal):this()
		{
			Init(ko_Progr, kPar, kVal);
		}
        /// <summary>
        /// Initialize the message
        /// </summary>
        /// <param name="ko_Progr">ko_Progr value</param>
        /// <param name="kPar">kPar value</param>
        /// <param name="kVal">kVal value</param>
        [DispId(50)]
        public void Init(byte ko_Progr, byte kPar, byte kVal)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Message.EXECUTE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x8D;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x03;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[3];
			tmpINFO[0] = ko_Progr;
			tmpINFO[1] = kPar;
			tmpINFO[2] = kVal;
			this.FieldINFO = tmpINFO;
            this.KO_Progr = ko_Progr;
            this.KPar = kPar;
            this.KVal = kVal;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteKeyPar";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteKeyPar result = new ExecuteKeyPar();
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
	}
}
