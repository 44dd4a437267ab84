/*
 * Models hardware-version messages in three forms. The ask request has no FieldINFO. The response
 * carries version, release and build in three bytes. The extended response puts a device byte in
 * front of those three. The HwVersion base decodes FieldINFO into Version, Release and Build in
 * its setter, and ResponseHwVersionEx overrides that setter for its four-byte layout. The response
 * types' Init methods set FieldFT, FieldFC, FieldPD and FieldINFO together and then assign the
 * properties directly. Every Clone makes a new instance of its own type and assigns copied FieldPD
 * and FieldINFO, so the copy is decoded again.
 */
using System;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("578B222E-4363-428e-BE2F-3A7925CEED9B")]
    public class HwVersion : Message, IMessage, IParse
    {
        #region[FIELDS]

        [System.Runtime.InteropServices.DispId(40)]
        public byte Version { get; internal set; }

        [System.Runtime.InteropServices.DispId(41)]
        public byte Release { get; internal set; }

        [System.Runtime.InteropServices.DispId(42)]
        public byte Build { get; internal set; }

        [System.Runtime.InteropServices.DispId(43)]
        override public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Only the first three bytes are decoded; any extra bytes are stored but ignored.
                // A null or shorter array leaves Version, Release and Build unchanged. Example:
                // {2, 7, 15} gives Version 2, Release 7, Build 15.
                if (value != null && value.Length >= 3)
                {
                    this.Version = base.FieldINFO[0];
                    this.Release = base.FieldINFO[1];
                    this.Build = base.FieldINFO[2];
                }
            }
        }

        #endregion [FIELDS]

        #region[INITIALIZERS]
        #endregion [INITIALIZERS]

        #region[METHODS]

        [System.Runtime.InteropServices.DispId(44)]
        new public string ToString()
        {
            return "HwVersion";
        }

        [System.Runtime.InteropServices.DispId(45)]
        new public IMessage Clone()
        {
            // Assigning FieldINFO through the virtual setter decodes the version fields again on
            // the copy. FieldFT and FieldFC are not assigned here.
            HwVersion result = new HwVersion();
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

    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("C0100B1C-EED3-44fb-BC07-CDAD13651F1B")]
    public class AskHwVersion : HwVersion, IMessage, IParse
    {
        public AskHwVersion()
            : base()
        {
            // Request form: ask FieldFT, the hardware-version FieldFC and an empty FieldPD;
            // FieldINFO is left unset.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_HWVERSION };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EMPTY };
        }

        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "AskHwVersion";
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            // FieldFT and FieldFC come from the AskHwVersion constructor; any FieldINFO present is
            // copied as well.
            AskHwVersion result = new AskHwVersion();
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
    [System.Runtime.InteropServices.Guid("A8C516A9-1738-4e3d-8D88-8A38393133B8")]
    public class ResponseHwVersion : HwVersion, IMessage, IParse
    {
        public ResponseHwVersion()
            : base()
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_HWVERSION };
            // FieldPD carries the three-byte code next to the three FieldINFO bytes set below.
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE };
            this.FieldINFO = new byte[3];
        }

        public ResponseHwVersion(byte version, byte release, byte build)
            : this()
        {
            Init(version, release, build);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte version, byte release, byte build)
        {
            // Init also rewrites FieldFT, FieldFC and FieldPD, so calling it on a reused instance
            // restores the response header.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_HWVERSION };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE };
            byte[] info = new byte[3];
            info[0] = version;
            info[1] = release;
            info[2] = build;
            // This assignment already decodes the three values through the HwVersion setter; the
            // direct assignments that follow store the same results.
            this.FieldINFO = info;
            this.Version = version;
            this.Release = release;
            this.Build = build;
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public string ToString()
        {
            return "ResponseHwVersion";
        }

        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            ResponseHwVersion result = new ResponseHwVersion();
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
    [System.Runtime.InteropServices.Guid("D1A29455-538D-497d-80ED-A3B7F65EFBAB")]
    public class ResponseHwVersionEx : HwVersion, IMessage, IParse
    {
        /// <summary>
        /// Holds FieldINFO[0] of the four-byte layout; unlike the other fields it has a public
        /// setter.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public byte Device { get; set; }

        [System.Runtime.InteropServices.DispId(51)]
        override public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // base.FieldINFO runs the HwVersion setter, which decodes bytes 0 to 2 with the
                // three-byte offsets; the lines below then overwrite those values. Example: {9, 2,
                // 7, 15} first gives Version 9, Release 2, Build 7, then Device 9, Version 2,
                // Release 7, Build 15.
                base.FieldINFO = value;
                // For a null array or one under four bytes the overwrite is skipped. A three-byte
                // array is therefore decoded with the three-byte offsets, and Device is not
                // touched.
                if (value != null && value.Length >= 4)
                {
                    this.Device = base.FieldINFO[0];
                    this.Version = base.FieldINFO[1];
                    this.Release = base.FieldINFO[2];
                    this.Build = base.FieldINFO[3];
                }
            }
        }

        public ResponseHwVersionEx()
            : base()
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_HWVERSION };
            // FieldPD is one above the three-byte code, next to the four FieldINFO bytes.
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
            // Calls the HwVersion setter directly, which reads these zero bytes into Version,
            // Release and Build; Device keeps its default of 0.
            base.FieldINFO = new byte[4];
        }

        /// <summary>
        /// Does not chain to the parameterless constructor. Init sets FieldFT, FieldFC, FieldPD and
        /// FieldINFO itself, so the header still ends up as the response form.
        /// </summary>
        public ResponseHwVersionEx(byte device, byte version, byte release, byte build)
        {
            Init(device, version, release, build);
        }

        [System.Runtime.InteropServices.DispId(52)]
        public void Init(byte device, byte version, byte release, byte build)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_HWVERSION };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
            byte[] info = new byte[4];
            info[0] = device;
            info[1] = version;
            info[2] = release;
            info[3] = build;
            // This goes through the HwVersion setter, which fills Version, Release and Build from
            // bytes 0 to 2, that is device, version and release. The four assignments after it set
            // every property to its argument; without them Version would hold the device byte.
            base.FieldINFO = info;
            this.Device = device;
            this.Version = version;
            this.Release = release;
            this.Build = build;
        }

        [System.Runtime.InteropServices.DispId(53)]
        new public string ToString()
        {
            return "ResponseHwVersionEx";
        }

        [System.Runtime.InteropServices.DispId(54)]
        new public IMessage Clone()
        {
            // result.FieldINFO dispatches to this class's override, so the copy's Device and
            // version fields are decoded with the four-byte offsets.
            ResponseHwVersionEx result = new ResponseHwVersionEx();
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
