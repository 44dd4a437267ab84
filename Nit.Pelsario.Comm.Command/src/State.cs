using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Header for State message 
	/// </summary>
	[Guid("0B20E76A-FF64-4b7b-BAEA-031AA59D82C0")]
	public class State : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		/// <summary>
		/// default constructor
		/// </summary>
		public State()
		{
		}
		/// <summary>
		/// DeviceState field
		/// </summary>
		[DispId(40)]
		public byte DeviceState
		{
            get;
            internal set;
		}
		/// <summary>
		/// FieldINFO field
		/// </summary>
		[DispId(41)]
		public byte[] FieldINFO
		{
			get 
			{
				return base.FieldINFO;
			}
			set 
			{
				base.FieldINFO = value;
				if(value != null && value.Length > 0)
					DeviceState = FieldINFO[0];
			}
		}
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(42)]
		public new string ToString()
		{
			return "State";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(43)]
		public new IMessage Clone()
		{
			State result = new State();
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
	/// AskState message
	/// </summary>
	[Guid("68A747FE-090B-4c93-B1A3-A771D4F874D4")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class AskState : Nit.Pelsario.Comm.Command.State, IMessage, IParse
	{
		/// <summary>
		/// AskState constructor
		/// </summary>
		public AskState()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.ASK;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x79;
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
			return "AskState";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskState result = new AskState();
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
	/// ResponseState message
	/// </summary>
	[Guid("E14A48C0-B27D-44e0-A747-A54C0E4EE3D4")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ResponseState : Nit.Pelsario.Comm.Command.State, IMessage, IParse
	{
		/// <summary>
		/// ResponseState constructor
		/// </summary>
		public ResponseState()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.RESPONSE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x79;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x01;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[1];
			this.FieldINFO = tmpINFO;
		}
		/// <summary>
		/// ResponseState constructor
		/// </summary>
		/// <param name="deviceState">device state value</param>
		public ResponseState(byte deviceState):this()
		{
			Init(deviceState);
		}
        /// <summary>
        /// initialize the message
        /// </summary>
        /// <param name="deviceState">device state value</param>
        [DispId(50)]
        public void Init(byte deviceState)
        {
            byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x79;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x01;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[1];
			tmpINFO[0] = deviceState;
			this.FieldINFO = tmpINFO;
            this.DeviceState = deviceState;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseState";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseState result = new ResponseState();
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
	/// ExecuteState message
	/// </summary>
	[Guid("5399E372-16B8-4e74-849A-0C6435ABBE0D")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteState : Nit.Pelsario.Comm.Command.State, IMessage, IParse
	{
		/// <summary>
		/// ExecuteState constructor
		/// </summary>
		public ExecuteState()
		{
			this.FieldFT = Nit.Pelsario.Comm.Command.Message.EXECUTE;
			byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x79;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x01;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[1];
			this.FieldINFO = tmpINFO;
		}
		/// <summary>
		/// ExecuteState constructor
		/// </summary>
		/// <param name="deviceState">device state value</param>
		public ExecuteState(byte deviceState):this()
		{
			Init(deviceState);
		}
        /// <summary>
        /// initialize the message
        /// </summary>
        /// <param name="deviceState">device state value</param>
        [DispId(50)]
        public void Init(byte deviceState)
        {
            byte[] tmpFC = new byte[1];
			tmpFC[0] = (byte)0x79;
			this.FieldFC = tmpFC;
			byte[] tmpPD = new byte[1];
			tmpPD[0] = (byte)0x01;
			this.FieldPD = tmpPD;
			byte[] tmpINFO = new byte[1];
			tmpINFO[0] = deviceState;
			this.FieldINFO = tmpINFO;
            this.DeviceState = deviceState;
        }
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteState";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteState result = new ExecuteState();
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
