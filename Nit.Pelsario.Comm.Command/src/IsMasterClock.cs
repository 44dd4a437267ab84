/*
 * Models the time-sync master-clock messages: an ask request, a response and an execute command,
 * all built on IsMasterClock, whose FieldINFO setter copies the first byte into IsMaster. The
 * response and execute types start with a single zero FieldINFO byte. Their Init rewrites FieldFT,
 * FieldFC, FieldPD and FieldINFO together, with FieldPD holding the one-byte code. Every Clone
 * creates an instance of its own type through the parameterless constructor and then replaces
 * FieldPD and FieldINFO with copies, so IsMaster is decoded again on the copy.
 */
using System;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("9047521B-3D01-44c5-8687-F2B6044643A2")]
    public class IsMasterClock : Message, IMessage, IParse
    {
        #region[FIELDS]

        /// <summary>
        /// Holds FieldINFO[0] as a raw byte; no range is checked, so any value from 0 to 255 is
        /// kept.
        /// </summary>
        [System.Runtime.InteropServices.DispId(40)]
        public byte IsMaster { get; internal set; }

        [System.Runtime.InteropServices.DispId(41)]
        override public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // A null or empty array is stored but leaves IsMaster as it was; bytes after the
                // first are stored and ignored.
                if (value != null && value.Length > 0)
                {
                    this.IsMaster = base.FieldINFO[0];
                }
            }
        }

        #endregion [FIELDS]

        #region[INITIALIZERS]
        #endregion [INITIALIZERS]

        #region[METHODS]

        [System.Runtime.InteropServices.DispId(42)]
        new public string ToString()
        {
            return "IsMasterClock";
        }

        [System.Runtime.InteropServices.DispId(43)]
        new public IMessage Clone()
        {
            // Copies FieldPD and FieldINFO into new arrays; FieldFT and FieldFC are not assigned
            // here.
            IsMasterClock result = new IsMasterClock();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }

        #endregion [METHODS]
    }

    /// <summary>
    /// ClassInterface AutoDual exposes the public members to COM clients, and the DispId values fix
    /// their dispatch numbers, so renumbering them changes what COM callers invoke.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("83F38DE7-9A54-4cd2-97AC-C0B96DA3E49A")]
    public class AskIsMasterClock : IsMasterClock, IMessage, IParse
    {
        public AskIsMasterClock()
            : base()
        {
            // The ask form uses the time-sync FieldFC with an empty FieldPD and sets no FieldINFO.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_TMSYNC };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EMPTY };
        }

        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "AskIsMasterClock";
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            // The new instance already has the ask header, so only FieldPD and FieldINFO are
            // copied.
            AskIsMasterClock result = new AskIsMasterClock();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }
    }

    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("284DDD46-2944-46c3-B5AC-FCCF7E22E05A")]
    public class ResponseIsMasterClock : IsMasterClock, IMessage, IParse
    {
        public ResponseIsMasterClock()
            : base()
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_TMSYNC };
            // The one-byte FieldPD code goes with the one-byte FieldINFO.
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_1_BYTE };
            // Starting at 0 means FieldINFO and IsMaster are defined before Init runs; the setter
            // sets IsMaster to 0.
            this.FieldINFO = new byte[1] { 0x00 };
        }

        public ResponseIsMasterClock(byte isMaster)
            : this()
        {
            Init(isMaster);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte isMaster)
        {
            // Init also resets FieldFT, FieldFC and FieldPD, so calling it on a used instance
            // restores the response header along with the new value.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_TMSYNC };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_1_BYTE };
            // The setter already copies isMaster into IsMaster, and the next line stores the same
            // value. Example: Init(1) gives FieldINFO {1} and IsMaster 1.
            this.FieldINFO = new byte[1] { isMaster };
            this.IsMaster = isMaster;
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public string ToString()
        {
            return "ResponseIsMasterClock";
        }

        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            // A fresh ResponseIsMasterClock has FieldINFO {0}. The copy replaces it, or null does
            // when this instance holds null, and in that case the clone's IsMaster stays 0.
            ResponseIsMasterClock result = new ResponseIsMasterClock();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }
    }

    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("FF96449A-AD54-4c3c-B6C3-F2ADA5E32E0B")]
    public class ExecuteIsMasterClock : IsMasterClock, IMessage, IParse
    {
        public ExecuteIsMasterClock()
            : base()
        {
            // Same layout as the response type; only FieldFT differs, marking the execute form.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_TMSYNC };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_1_BYTE };
            this.FieldINFO = new byte[1] { 0x00 };
        }

        public ExecuteIsMasterClock(byte isMaster)
            : this()
        {
            this.Init(isMaster);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte isMaster)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_TMSYNC };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_1_BYTE };
            // A new one-element array is built on each call, so an earlier FieldINFO array is not
            // written to.
            this.FieldINFO = new byte[1] { isMaster };
            this.IsMaster = isMaster;
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public string ToString()
        {
            return "ExecuteIsMasterClock";
        }

        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            // The constructor has already set the execute FieldFT and the time-sync FieldFC; only
            // FieldPD and FieldINFO are copied in.
            ExecuteIsMasterClock result = new ExecuteIsMasterClock();
            byte[] initial_PD = null;
            if (this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for (int n = 0; n < this.FieldPD.Length; n++)
                {
                    initial_PD[n] = this.FieldPD[n];
                }
            }
            result.FieldPD = initial_PD;

            byte[] initial_INFO = null;
            if (this.FieldINFO != null)
            {
                initial_INFO = new byte[this.FieldINFO.Length];
                for (int n = 0; n < this.FieldINFO.Length; n++)
                {
                    initial_INFO[n] = this.FieldINFO[n];
                }
            }
            result.FieldINFO = initial_INFO;
            return result;
        }
    }
}
