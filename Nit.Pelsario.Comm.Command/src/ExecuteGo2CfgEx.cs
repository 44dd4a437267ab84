using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// The class for the execute GO to cfg class with data.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual), Guid("4BFE4D5A-CB28-4834-A2D4-4CEA317AC93E")]
	public class ExecuteGo2CfgEx : Go2Cfg, IMessage, IParse  
	{
		public ExecuteGo2CfgEx() 
		{
			this.FieldFT = 125; // Represents the command type.
			this.FieldFC = new byte[] {0x02};// Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			this.FieldINFO = new byte[]{0};
		}

		/// <summary>
		/// Creates the message and assigns the parameter to FieldINFO.
		/// </summary>
		/// <param name="info">The parameter for GO to config.</param>
		public ExecuteGo2CfgEx(byte[] info) : this() 
		{
			this.Init(ref info);
		}
		#region IMessage Members

		/// <summary>
		/// The init function assigns a copy of the parameter to FieldINFO.
		/// </summary>
		/// <param name="info">The parameter for GO to config.</param>
		[DispId(50)]
		public void Init(ref byte[] info) 
		{

			this.FieldFC = new byte[] {0x02};// Represents the command code.
			this.FieldPD = new byte[] { 0x01 };
			byte[] fieldINFO = null;
			if(info != null )
			{
				fieldINFO = new byte[info.Length];
				for(int i = 0; i < info.Length; i++)
				{
					fieldINFO[i] = info[i];
				}
			}
			this.FieldINFO = fieldINFO;
		}
		[DispId(51)]
		public new string ToString()
		{
			return "ExecuteGo2CfgEx";
		}


		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteGo2CfgEx msg = new ExecuteGo2CfgEx();
			//Copy members
			byte[] fieldPD = null;
			if(this.FieldPD != null )
			{
				fieldPD = new byte[this.FieldPD.Length];
				for(int i = 0; i < this.FieldPD.Length; i++)
				{
					fieldPD[i] = this.FieldPD[i];
				}
			}
			msg.FieldPD = fieldPD;
			byte[] fieldINFO = null;
			if(this.FieldINFO != null)
			{
				fieldINFO = new byte[this.FieldINFO.Length];
				for(int i = 0; i < this.FieldINFO.Length; i++)
				{
					fieldINFO[i] = this.FieldINFO[i];
				}
			}
			msg.FieldINFO = fieldINFO;
			return msg;
		}
		#endregion

	}
}
