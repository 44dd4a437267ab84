/*
 * Carries a time of day as four single-byte INFO fields: hours, minutes, seconds and a time-zone
 * byte. Time itself only decodes INFO, in its FieldINFO setter. The ask variant sends PD {0} with
 * no INFO, while the response and execute variants start from a zeroed four-byte INFO and fill it
 * through Init. Unlike the icon and linguistic-group messages, the derived classes here do not
 * hide FieldINFO, so every INFO assignment in them runs Time's decode.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Date and time
    /// </summary>
    [GuidAttribute("6793D8B5-7070-47a7-BC88-2827F9634EB8")]
	public class Time: Message, IMessage, IParse
	{
		#region attributes

        /// <summary>
        /// Hours
        /// </summary>
        [DispId(40)]
        public byte Hours
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }
        /// <summary>
        /// Minutes
        /// </summary>
        [DispId(41)]
        public byte Minutes
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }
        /// <summary>
        /// Seconds
        /// </summary>
        [DispId(42)]
        public byte Seconds
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

        /// <summary>
        /// Stored as the raw fourth INFO byte with no conversion.
        /// </summary>
        [DispId(43)]
        public byte TimeZone
        {
            [DispId(0)]
            get;
            [DispId(0)]
            internal set;
        }

		/// <summary>
		/// Stores first, then decodes when four or more bytes arrive. Extra bytes are ignored, and
		/// null or shorter input leaves the four properties as they were.
		/// </summary>
		[DispId(44)]
		public new byte[] FieldINFO
		{
			[DispId(0)]
			get
			{
				return base.FieldINFO;
			}
			[DispId(0)]
			set
			{
				base.FieldINFO = value;
                if (value != null &&
                    value.Length >= 4)
                {
                    Hours = FieldINFO[0];
                    Minutes = FieldINFO[1];
                    Seconds = FieldINFO[2];
                    TimeZone = FieldINFO[3];
                }
			}
		}
		#endregion
		#region operations

		/// <summary>
		/// Sets no header fields; only the derived classes assign FT, FC and PD.
		/// </summary>
		public Time()
		{
		}

		[DispId(45)]
		public new String ToString()
		{
			return "Time";
		}
        /// <summary>
        /// Deep-copies PD and INFO. The INFO setter re-decodes the four fields on the copy, and a
        /// null INFO leaves them at zero.
        /// </summary>
        [DispId(46)]
        public new IMessage Clone()
        {
            Time obj = new Time();
            byte[] byPD = null;
            if (FieldPD != null)
            {
                byPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    byPD[i] = FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (FieldINFO != null)
            {
                byInfo = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    byInfo[i] = FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }
		#endregion
	}

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("44F6BCD0-88D3-4f24-978D-57EB1FC2FADC")]
	public class AskTime: Time, IMessage, IParse
	{
		#region operations
		/// <summary>
		/// Ask request with PD {0} and no INFO; function code 102 is the same for all three
		/// variants.
		/// </summary>
		public AskTime()
		{
			FieldFT = (byte)CommandType.Ask;
			FieldFC = new byte[]{102};
			FieldPD = new byte[]{0};
		}
		#endregion

		#region operations

		[DispId(50)]
		public new String ToString()
		{
			return "AskTime";
		}
		/// <summary>
		/// Copies PD and INFO onto a new AskTime, keeping the ask header set by its constructor.
		/// </summary>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskTime obj = new AskTime();
			byte[] byPD = null;
			if(this.FieldPD != null)
			{
				byPD = new byte[this.FieldPD.Length];
				for(int i = 0; i < this.FieldPD.Length; ++i)
				{
					byPD[i] = this.FieldPD[i];
				}
			}
			obj.FieldPD = byPD;
			byte[] byInfo = null;
			if(this.FieldINFO != null)
			{
				byInfo = new byte[this.FieldINFO.Length];
				for(int i = 0; i < this.FieldINFO.Length; ++i)
				{
					byInfo[i] = this.FieldINFO[i];
				}
			}
			obj.FieldINFO = byInfo;
			return (IMessage)obj;
		}
		#endregion
	}

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("F3099B61-3A29-4801-84CB-23D509136BB3")]
    public class ResponseTime : Time, IMessage, IParse
    {
        #region operations

        /// <summary>
        /// PD is the single byte 4, unlike the three-byte PD of the icon messages. The zero INFO
        /// decodes to 00:00:00 with time-zone byte 0.
        /// </summary>
        public ResponseTime()
        {
            FieldFT = (byte)CommandType.Response;
            FieldFC = new byte[] { 102 };
            FieldPD = new byte[] { 4 };
            FieldINFO = new byte[4];
        }

        public ResponseTime(byte hours, byte minutes, byte seconds, byte timeZone)
            : this()
        {
            Init(hours, minutes, seconds, timeZone);
        }

        /// <summary>
        /// Keeps FT from the constructor and rewrites FC and PD. The INFO assignment already
        /// decodes all four values, so the later property assignments only repeat them.
        /// </summary>
        [DispId(50)]
        public void Init(byte hours, byte minutes, byte seconds, byte timeZone)
        {
            FieldFC = new byte[] { 102 };
            FieldPD = new byte[] { 4 };
            byte[] byInfo = new byte[4];
            byInfo[0] = hours;
            byInfo[1] = minutes;
            byInfo[2] = seconds;
            byInfo[3] = timeZone;
            FieldINFO = byInfo;
            Hours = hours;
            Minutes = minutes;
            Seconds = seconds;
            TimeZone = timeZone;
        }

        [DispId(51)]
        public new String ToString()
        {
            return "ResponseTime";
        }
        /// <summary>
        /// The constructor's zeroed INFO is replaced by the copy. If the source INFO is null, the
        /// clone's INFO becomes null, but its properties stay at the zeros decoded in the
        /// constructor.
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            ResponseTime obj = new ResponseTime();
            byte[] byPD = null;
            if (this.FieldPD != null)
            {
                byPD = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; ++i )
                {
                    byPD[i] = this.FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (this.FieldINFO != null)
            {
                byInfo = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; ++i)
                {
                    byInfo[i] = this.FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }
        #endregion
    }

    /// <summary>
    /// Same layout and Init as ResponseTime, with FT set to Execute.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("33427704-0F94-4738-92A8-A97ED2BA5106")]
	public class ExecuteTime: Time, IMessage, IParse
	{
		#region operations
		public ExecuteTime()
		{
			FieldFT = (byte)CommandType.Execute;
			FieldFC = new byte[]{102};
			FieldPD = new byte[]{4};
            FieldINFO = new byte[4];
		}

        /// <summary>
        /// Example: ExecuteTime(13, 5, 0, 1) yields INFO {13, 5, 0, 1}, with Hours 13, Minutes 5,
        /// Seconds 0 and TimeZone 1.
        /// </summary>
        public ExecuteTime(byte hours, byte minutes, byte seconds, byte timeZone)
            : this()
		{
			Init(hours, minutes, seconds, timeZone);
		}

        [DispId(50)]
        public void Init(byte hours, byte minutes, byte seconds, byte timeZone)
        {
            FieldFC = new byte[] { 102 };
            FieldPD = new byte[] { 4 };
            byte[] byInfo = new byte[4];
            byInfo[0] = hours;
            byInfo[1] = minutes;
            byInfo[2] = seconds;
            byInfo[3] = timeZone;
            FieldINFO = byInfo;
            Hours = hours;
            Minutes = minutes;
            Seconds = seconds;
            TimeZone = timeZone;
        }

		#endregion

		#region operations

		[DispId(51)]
		public new String ToString()
		{
			return "ExecuteTime";
		}
		/// <summary>
		/// Copies PD and INFO onto a new ExecuteTime; its setter decodes the copied bytes over the
		/// zeros set by the constructor.
		/// </summary>
		[DispId(52)]
		public new IMessage Clone()
		{
			ExecuteTime obj = new ExecuteTime();
			byte[] byPD = null;
			if(this.FieldPD != null)
			{
				byPD = new byte[this.FieldPD.Length];
				for(int i = 0; i < this.FieldPD.Length; ++i)
				{
					byPD[i] = this.FieldPD[i];
				}
			}
			obj.FieldPD = byPD;
			byte[] byInfo = null;
			if(this.FieldINFO != null)
			{
				byInfo = new byte[this.FieldINFO.Length];
				for(int i = 0; i < this.FieldINFO.Length; ++i)
				{
					byInfo[i] = this.FieldINFO[i];
				}
			}
			obj.FieldINFO = byInfo;
			return (IMessage)obj;
		}
		#endregion
	}
}
