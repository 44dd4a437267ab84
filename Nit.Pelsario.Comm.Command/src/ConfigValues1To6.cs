/*
 * Messages under function code 0x83 that request or carry configuration values as raw bytes.
 * ConfigValues1To6 copies the first three INFO bytes into Cfg6_5, Cfg4_3 and Cfg2_1 whenever INFO
 * is assigned. AskConfigValues1To6 is the request, with frame type 126 and PD 00.
 * ResponseConfigValues1To6 is the three-byte reply with frame type 127, and
 * ResponseConfigValues1To6Ex a four-byte reply that leads with a Device byte. Init on the reply
 * types builds INFO and sets the properties, and each Clone copies PD and then INFO into a fresh
 * instance so the copy decodes its own properties.
 */
using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

#pragma warning disable 1591

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// The configuration bytes are kept exactly as received. The properties mirror INFO positions
    /// 0, 1 and 2 and can be set only inside this assembly.
    /// </summary>
    [Guid("7A7571C8-3FCF-4917-988D-D73233B047A3")]
    public class ConfigValues1To6 : Message, IMessage, IParse
    {
        public ConfigValues1To6()
        {
        }

        [DispId(40)]
        public byte Cfg6_5 { get; internal set; }
        [DispId(41)]
        public byte Cfg4_3 { get; internal set; }
        [DispId(42)]
        public byte Cfg2_1 { get; internal set; }

        /// <summary>
        /// Hides the inherited property, so decoding happens only through a ConfigValues1To6-typed
        /// reference; an assignment through a Message reference stores the bytes without filling
        /// the properties.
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
                // Null or fewer than three bytes: INFO is stored and the properties keep their
                // earlier values. Bytes past the third stay in INFO but are ignored here.
                if (value != null && value.Length >= 3)
                {
                    this.Cfg6_5 = this.FieldINFO[0];
                    this.Cfg4_3 = this.FieldINFO[1];
                    this.Cfg2_1 = this.FieldINFO[2];
                }
            }
        }

        [DispId(44)]
        new public string ToString()
        {
            return "ConfigValues1To6";
        }

        /// <summary>
        /// Copies PD and INFO into new arrays; assigning INFO last runs the setter above, so the
        /// copy's properties match its bytes.
        /// </summary>
        [DispId(45)]
        new public IMessage Clone()
        {
            ConfigValues1To6 m = new ConfigValues1To6();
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
    /// Request form: frame type 126 and PD 00; no INFO is set here.
    /// </summary>
    [Guid("D96D6A17-A6D9-420f-A33D-183DFCDBB5CF")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskConfigValues1To6 : ConfigValues1To6, IMessage, IParse
    {
        public AskConfigValues1To6()
            : base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x83 };
            this.FieldPD = new byte[] { 0x00 };
        }

        [DispId(50)]
        new public string ToString()
        {
            return "AskConfigValues1To6";
        }

        [DispId(51)]
        new public IMessage Clone()
        {
            AskConfigValues1To6 m = new AskConfigValues1To6();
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

    [Guid("C2835C65-0A89-45c4-8A8A-7DC28093E6B8")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseConfigValues1To6 : ConfigValues1To6, IMessage, IParse
    {
        public ResponseConfigValues1To6()
            : base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x83 };
            this.FieldPD = new byte[] { 0x03 };
            // Goes through ConfigValues1To6's setter, so the three properties start at 0 alongside
            // the zeroed INFO.
            this.FieldINFO = new byte[3];
        }

        /// <summary>
        /// this() runs first, so FT, FC and PD are set before Init replaces INFO.
        /// </summary>
        public ResponseConfigValues1To6(byte cfg6_5, byte cfg4_3, byte cfg2_1)
            : this()
        {
            this.Init(cfg6_5, cfg4_3, cfg2_1);
        }

        /// <summary>
        /// The setter call already fills the three properties from the new array, and the
        /// assignments after it write the same values. PD stays 03 because the array is always
        /// three bytes.
        /// </summary>
        [DispId(50)]
        new public void Init(byte cfg6_5, byte cfg4_3, byte cfg2_1)
        {
            this.FieldINFO = new byte[] { cfg6_5, cfg4_3, cfg2_1 };
            this.Cfg6_5 = cfg6_5;
            this.Cfg4_3 = cfg4_3;
            this.Cfg2_1 = cfg2_1;
        }

        [DispId(51)]
        new public string ToString()
        {
            return "ResponseConfigValues1To6";
        }

        /// <summary>
        /// The default constructor supplies FT 127, FC 0x83 and a zeroed INFO, which the copied
        /// arrays then replace.
        /// </summary>
        [DispId(52)]
        new public IMessage Clone()
        {
            ResponseConfigValues1To6 m = new ResponseConfigValues1To6();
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
    /// Reply variant with a leading Device byte, so INFO is four bytes and PD is 04. Device has a
    /// public setter, unlike the inherited Cfg properties.
    /// </summary>
    [Guid("A0C75249-6CA1-4f1a-94B4-139B9090107A")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseConfigValues1To6Ex : ConfigValues1To6, IMessage, IParse
    {
        [DispId(50)]
        public byte Device { get; set; }

        public ResponseConfigValues1To6Ex()
            : base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x83 };
            this.FieldPD = new byte[] { 0x04 };
            // Written through base, so ConfigValues1To6's setter runs on four zero bytes; the Cfg
            // properties become 0 and Device keeps its default 0.
            base.FieldINFO = new byte[4];
        }

        public ResponseConfigValues1To6Ex(byte device, byte cfg6_5, byte cfg4_3, byte cfg2_1)
            : this()
        {
            this.Init(device, cfg6_5, cfg4_3, cfg2_1);
        }

        /// <summary>
        /// Hides the base property again with the shifted layout: Device at byte 0, then Cfg6_5,
        /// Cfg4_3 and Cfg2_1 at bytes 1 to 3.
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
                // base.FieldINFO runs ConfigValues1To6's setter, which reads bytes 0..2 with the
                // three-byte layout, so the Cfg properties briefly hold values one position off.
                // The assignments below must follow it. Example: 07 11 22 33 first sets Cfg6_5 =
                // 07, then ends with Device 07, Cfg6_5 0x11, Cfg4_3 0x22 and Cfg2_1 0x33.
                base.FieldINFO = value;
                // With exactly three bytes, only the base setter's decoding has run: the Cfg
                // properties take bytes 0..2 and Device is unchanged.
                if (value != null && value.Length >= 4)
                {
                    this.Device = this.FieldINFO[0];
                    this.Cfg6_5 = this.FieldINFO[1];
                    this.Cfg4_3 = this.FieldINFO[2];
                    this.Cfg2_1 = this.FieldINFO[3];
                }
            }
        }

        /// <summary>
        /// Assigning through base skips this class's setter. The base setter places bytes 0..2 into
        /// the Cfg properties one position off, and the four assignments then overwrite them with
        /// the intended values.
        /// </summary>
        [DispId(52)]
        new public void Init(byte device, byte cfg6_5, byte cfg4_3, byte cfg2_1)
        {
            base.FieldINFO = new byte[] { device, cfg6_5, cfg4_3, cfg2_1 };
            this.Device = device;
            this.Cfg6_5 = cfg6_5;
            this.Cfg4_3 = cfg4_3;
            this.Cfg2_1 = cfg2_1;
        }

        [DispId(53)]
        new public string ToString()
        {
            return "ResponseConfigValues1To6Ex";
        }

        /// <summary>
        /// m is typed ResponseConfigValues1To6Ex, so m.FieldINFO uses this class's setter and
        /// decodes Device and the Cfg values with the four-byte layout.
        /// </summary>
        [DispId(54)]
        new public IMessage Clone()
        {
            ResponseConfigValues1To6Ex m = new ResponseConfigValues1To6Ex();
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
