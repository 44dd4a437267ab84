/*
 * Builds two execute messages that carry a skin selection. One holds the skin code and a version
 * triple in four FieldINFO bytes. The other adds two 24-bit colors for ten bytes. Each
 * parameterless constructor fixes FieldFT, FieldFC and FieldPD. Init rewrites FieldFC, FieldPD and
 * FieldINFO together and copies the same arguments into the Skin properties, so after Init the
 * bytes and the properties agree. The parameterized constructors run the parameterless one first
 * and then Init. Clone builds a fresh instance and copies only the FieldPD and FieldINFO bytes
 * into it.
 */
using System;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("7C67D9EB-1E85-411e-A8CA-5AA5FE679141")]
    public class ExecuteSkin : Skin, IMessage, IParse
    {
        public ExecuteSkin() : base()
        {
            FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            // ExecuteSkinEx keeps this same FieldFC but uses a three-byte FieldPD in place of this
            // single byte.
            FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK };
            FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONG };
            // Zero-filled placeholder with the four-byte layout; Init replaces it with a new
            // array.
            FieldINFO = new byte[4];
        }
        
        public ExecuteSkin(byte btSkinCode, byte version, byte release, byte build)
            : this()
        {
            this.Init(btSkinCode, version, release, build);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte btSkinCode, byte version, byte release, byte build)
        {
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONG };
            // FieldINFO layout: [0] skin code, [1] version, [2] release, [3] build. Example:
            // Init(5, 1, 2, 3) stores {5, 1, 2, 3}.
            byte[] info = new byte[4];
            info[0] = btSkinCode;
            info[1] = version;
            info[2] = release;
            info[3] = build;
            this.FieldINFO = info;
            // The same four values also go straight into the Skin properties, so readers of either
            // the bytes or the properties see the arguments.
            this.BTSkinCode = btSkinCode;
            this.Version = version;
            this.Release = release;
            this.Build = build;
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public string ToString()
        {
            return "ExecuteSkin";
        }

        /// <summary>
        /// Copies FieldPD and FieldINFO element by element into new arrays, and a null array stays
        /// null. FieldFT and FieldFC are not assigned here, so the copy keeps what the
        /// parameterless constructor set.
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            ExecuteSkin result = new ExecuteSkin();
            byte[] initial_PD = null;
            if(this.FieldPD != null)
            {
                initial_PD = new byte[this.FieldPD.Length];
                for(int n = 0; n < this.FieldPD.Length; n++)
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
    [System.Runtime.InteropServices.Guid("438CFCF6-3961-48b5-926C-E7D7703B5519")]
    public class ExecuteSkinEx : Skin, IMessage, IParse
    {
        public ExecuteSkinEx()
            : base()
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK };
            this.FieldPD = new byte[3]
            {
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONG_LEN, 
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONGEX_1, 
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONGEX_2,
            };
            // Ten bytes: the four header bytes as in ExecuteSkin, then three bytes for each color.
            this.FieldINFO = new byte[10];
        }

        public ExecuteSkinEx(byte btSkinCode, byte version, byte release, byte build, uint bgcolor, uint fgcolor)
            : this()
        {
            this.Init(btSkinCode, version, release, build, bgcolor, fgcolor);
        }

        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte btSkinCode, byte version, byte release, byte build, uint bgcolor, uint fgcolor)
        {
            this.FieldFC = new byte[] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK };
            this.FieldPD = new byte[]
            {
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONG_LEN, 
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONGEX_1, 
                Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_NOEGOSK_LONGEX_2,
            };
            byte[] info = new byte[10];
            info[0] = btSkinCode;
            info[1] = version;
            info[2] = release;
            info[3] = build;
            // Each color keeps only its low 24 bits, high byte first, and bits 24 to 31 are
            // dropped. Example: bgcolor 0x00112233 gives info[4..6] = 0x11, 0x22, 0x33, and
            // 0xFF112233 gives the same three bytes.
            info[4] = (byte)((bgcolor >> 16) & 0x000000FF);
            info[5] = (byte)((bgcolor >> 8) & 0x000000FF);
            info[6] = (byte)((bgcolor >> 0) & 0x000000FF);
            info[7] = (byte)((fgcolor >> 16) & 0x000000FF);
            info[8] = (byte)((fgcolor >> 8) & 0x000000FF);
            info[9] = (byte)((fgcolor >> 0) & 0x000000FF);
            this.FieldINFO = info;
            this.BTSkinCode = btSkinCode;
            this.Version = version;
            this.Release = release;
            this.Build = build;
            // BGColor and FGColor keep the full uint, top byte included, while FieldINFO carries
            // only three bytes of each.
            this.BGColor = bgcolor;
            this.FGColor = fgcolor;
        }

        [System.Runtime.InteropServices.DispId(51)]
        new public string ToString()
        {
            return "ExecuteSkinEx";
        }

        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            // The fresh instance already has the execute FieldFT and the FieldFC. Only FieldPD and
            // FieldINFO are copied over, so the color and version bytes travel with the clone.
            ExecuteSkinEx result = new ExecuteSkinEx();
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
