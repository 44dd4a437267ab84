/*
 * Messages under function code 0x84 for the second group of configuration bytes, built the same
 * way as the first group. ConfigValues7To12 mirrors INFO bytes 0, 1 and 2 into Cfg12_11, Cfg10_9
 * and Cfg8_7 whenever INFO is assigned. The Ask type is the request, with frame type 126 and PD
 * 00. The plain Response type carries three bytes with PD 03, and the Ex Response type four bytes
 * with PD 04, the first being Device. Clone builds a fresh instance through the default
 * constructor and assigns INFO last, so the copy's properties are decoded from its own bytes.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

#pragma warning disable 1591

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// The properties only mirror INFO positions 0, 1 and 2 and can be set only inside this
    /// assembly.
    /// </summary>
    [Guid("6A2BE72E-FB5C-45f2-991A-134E696F3910")]
    public class ConfigValues7To12 : Message, IMessage, IParse
    {
        public ConfigValues7To12()
        {
        }

        [DispId(40)]
        public byte Cfg12_11 { get; internal set; }
        [DispId(41)]
        public byte Cfg10_9 { get; internal set; }
        [DispId(42)]
        public byte Cfg8_7 { get; internal set; }

        /// <summary>
        /// Decoding runs only through a ConfigValues7To12-typed reference, because this property
        /// hides the inherited one instead of overriding it.
        /// </summary>
        [DispId(43)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Null or fewer than three bytes: INFO is stored, but the properties keep their
                // earlier values. Extra bytes are kept but not decoded.
                if (value != null && value.Length >= 3)
                {
                    this.Cfg12_11 = this.FieldINFO[0];
                    this.Cfg10_9 = this.FieldINFO[1];
                    this.Cfg8_7 = this.FieldINFO[2];
                }
            }
        }

        [DispId(44)]
        new public string ToString()
        {
            return "ConfigValues7To12";
        }

        /// <summary>
        /// Copies PD and INFO into new arrays; a null array on the source stays null on the copy.
        /// </summary>
        [DispId(45)]
        new public IMessage Clone()
        {
            ConfigValues7To12 m = new ConfigValues7To12();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    /// <summary>
    /// Request form with frame type 126 and PD 00; no INFO is set here.
    /// </summary>
    [Guid("A47BD45B-95D6-4ee6-9003-3BBBDA7FB1F7")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskConfigValues7To12 : ConfigValues7To12, IMessage, IParse
    {
        public AskConfigValues7To12()
            : base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x84 };
            this.FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        new public string ToString()
        {
            return "AskConfigValues7To12";
        }

        [DispId(51)]
        new public IMessage Clone()
        {
            AskConfigValues7To12 m = new AskConfigValues7To12();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    [Guid("A4AE3D65-0849-49ad-8789-82D3FC219545")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseConfigValues7To12 : ConfigValues7To12, IMessage, IParse
    {
        public ResponseConfigValues7To12()
            : base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x84 };
            this.FieldPD = new byte[] { 0x03 };
            // Passes through ConfigValues7To12's setter, so the properties start at 0 with the
            // zeroed INFO.
            this.FieldINFO = new byte[3];
        }

        /// <summary>
        /// this() sets FT, FC and PD before Init replaces INFO.
        /// </summary>
        public ResponseConfigValues7To12(byte cfg12_11, byte cfg10_9, byte cfg8_7)
            : this()
        {
            this.Init(cfg12_11, cfg10_9, cfg8_7);
        }

        /// <summary>
        /// The setter already mirrors the new bytes into the properties, and the following
        /// assignments write the same values. INFO is always three bytes here, so PD 03 stays
        /// accurate.
        /// </summary>
        [DispId(50)]
        new public void Init(byte cfg12_11, byte cfg10_9, byte cfg8_7)
        {
            this.FieldINFO = new byte[] { cfg12_11, cfg10_9, cfg8_7 };
            this.Cfg12_11 = cfg12_11;
            this.Cfg10_9 = cfg10_9;
            this.Cfg8_7 = cfg8_7;
        }

        [DispId(51)]
        new public string ToString()
        {
            return "ResponseConfigValues7To12";
        }

        /// <summary>
        /// The default constructor supplies FT 127 and FC 0x84; the copied PD and INFO then replace
        /// its arrays.
        /// </summary>
        [DispId(52)]
        new public IMessage Clone()
        {
            ResponseConfigValues7To12 m = new ResponseConfigValues7To12();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }

    /// <summary>
    /// Four-byte reply with Device first and PD 04. Device has a public setter, unlike the
    /// inherited Cfg properties.
    /// </summary>
    [Guid("5B8FA95F-AA16-468d-BA64-C4E298401CD1")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseConfigValues7To12Ex : ConfigValues7To12, IMessage, IParse
    {
        [DispId(50)]
        public byte Device { get; set; }

        /// <summary>
        /// Uses the shifted layout: Device at byte 0, Cfg12_11 at 1, Cfg10_9 at 2 and Cfg8_7 at 3.
        /// </summary>
        [DispId(51)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // The base setter runs first and decodes bytes 0..2 as Cfg12_11, Cfg10_9 and
                // Cfg8_7, one position off for this layout. The lines below overwrite them.
                // Example: 05 A0 B0 C0 ends as Device 05, Cfg12_11 0xA0, Cfg10_9 0xB0 and Cfg8_7
                // 0xC0.
                base.FieldINFO = value;
                // A three-byte INFO gets only the base decoding, so the Cfg properties take bytes
                // 0..2 and Device is unchanged.
                if (value != null && value.Length >= 4)
                {
                    this.Device = this.FieldINFO[0];
                    this.Cfg12_11 = this.FieldINFO[1];
                    this.Cfg10_9 = this.FieldINFO[2];
                    this.Cfg8_7 = this.FieldINFO[3];
                }
            }
        }

        public ResponseConfigValues7To12Ex()
            : base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x84 };
            this.FieldPD = new byte[] { 0x04 };
            // Written through base so the base setter sees four zero bytes; the Cfg properties
            // become 0 and Device keeps its default 0.
            base.FieldINFO = new byte[4];
        }

        /// <summary>
        /// this() runs first, so FT, FC and PD are set before Init fills INFO.
        /// </summary>
        public ResponseConfigValues7To12Ex(byte device, byte cfg12_11, byte cfg10_9, byte cfg8_7)
            : this()
        {
            this.Init(device, cfg12_11, cfg10_9, cfg8_7);
        }

        /// <summary>
        /// Assigning through base skips this class's setter. The four assignments replace the
        /// off-by-one values the base setter just decoded.
        /// </summary>
        [DispId(52)]
        new public void Init(byte device, byte cfg12_11, byte cfg10_9, byte cfg8_7)
        {
            base.FieldINFO = new byte[] { device, cfg12_11, cfg10_9, cfg8_7 };
            this.Device = device;
            this.Cfg12_11 = cfg12_11;
            this.Cfg10_9 = cfg10_9;
            this.Cfg8_7 = cfg8_7;
        }

        [DispId(53)]
        new public string ToString()
        {
            return "ResponseConfigValues7To12Ex";
        }

        /// <summary>
        /// m is typed ResponseConfigValues7To12Ex, so assigning INFO decodes Device and the Cfg
        /// values with the four-byte layout.
        /// </summary>
        [DispId(54)]
        new public IMessage Clone()
        {
            ResponseConfigValues7To12Ex m = new ResponseConfigValues7To12Ex();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }
}
