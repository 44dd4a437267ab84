using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    //=======================================
    //=======================================
    //=======================================

    [Guid("FD09DB5F-E51C-41f1-B35E-D0706743BCD6")]
    public class Skin : Message, IMessage, IParse
    {
        //=======================================
        // Constructores de la clase
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public Skin()
        {
        }
        //=======================================
        #region Store
        [System.Runtime.InteropServices.DispId(40)]
        public byte BTSkinCode { get; internal set; }
        [System.Runtime.InteropServices.DispId(41)]
        public byte Version { get; internal set; }
        [System.Runtime.InteropServices.DispId(42)]
        public byte Release { get; internal set; }
        [System.Runtime.InteropServices.DispId(43)]
        public byte Build { get; internal set; }
        [System.Runtime.InteropServices.DispId(50)]
        public uint BGColor { get; internal set; }
        //***********************************************
        [System.Runtime.InteropServices.DispId(51)]
        public uint FGColor { get; internal set; }
        #endregion
        [System.Runtime.InteropServices.DispId(44)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 4)
                {
                    BTSkinCode = FieldINFO[0];
                    Version = FieldINFO[1];
                    Release = FieldINFO[2];
                    Build = FieldINFO[3];
                }
                if (value != null && value.Length >= 10)
                {
                    BGColor = (uint)(FieldINFO[4] << 16 | FieldINFO[5] << 8 | FieldINFO[6]);
                    FGColor = (uint)(FieldINFO[7] << 16 | FieldINFO[8] << 8 | FieldINFO[9]);
                }
            }
        }
        //=======================================
        //=======================================

        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(45)]
        new public String ToString()
        {
            return "Skin";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(46)]
        new public IMessage Clone()
        {
            Skin cl = new Skin();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion

    }


    //=======================================
    //=======================================
    //=======================================
    /// <summary>
    /// Clase Ask Skin
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("D146A3F7-BA72-4429-A124-0871F91A2E79")]
    public class AskSkin : Skin, IMessage, IParse
    {
        public AskSkin() :
            base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[] { 0x64 };
            this.FieldPD = new byte[] { 0x00 };
        }
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        new public String ToString()
        {
            return "AskSkin";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            AskSkin cl = new AskSkin();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }
        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    /// <summary>
    /// Clase Response Skin
    /// </summary>
    [Guid("E9AC0FA1-2D5B-4bee-A0AA-392A8040F8BE")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseSkin : Skin, IMessage, IParse
    {
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseSkin() :
            base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x64 };
            this.FieldPD = new byte[] { 0x04 };
            this.FieldINFO = new byte[] { 0x00, 0x00, 0x00, 0x00 };
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseSkin(byte btSkinCode, byte version, byte release, byte build):this()
        {
            Init(btSkinCode, version, release, build);
        }
        //=======================================
        /// <summary>
        /// este es el inicializador de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte btSkinCode, byte version, byte release, byte build)
        {
            this.FieldFC = new byte[] { 0x64 };
            this.FieldPD = new byte[] { 0x04 };
            byte[] local = new byte[4];
            local[0] = btSkinCode;
            local[1] = version;
            local[2] = release;
            local[3] = build;
            this.FieldINFO = local;
            this.BTSkinCode = btSkinCode;
            this.Version = version;
            this.Release = release;
            this.Build = build;
        }

        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public String ToString()
        {
            return "ResponseSkin";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            ResponseSkin cl = new ResponseSkin();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion
    }

    //=======================================
    //=======================================
    //=======================================
    /// <summary>
    /// Clase Response Skin
    /// </summary>
    [Guid("BA632612-FDEE-4b21-A40E-C69DC4DCD490")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseSkinEx : Skin, IMessage, IParse
    {
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseSkinEx() :
            base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x64 };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x0A };
            this.FieldINFO = new byte[] {0x00, 0x00, 0x00, 0x00, // btSkinCode... release, build
                0x00, 0x00, 0x00, // bgcolor
                0x00, 0x00, 0x00}; // fgcolor
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseSkinEx(byte btSkinCode, byte version, byte release, byte build, uint bgcolor, uint fgcolor):this()
        {
            Init(btSkinCode, version, release, build, bgcolor, fgcolor);
        }
        //=======================================
        /// <summary>
        /// este es el inicializador de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
        public void Init(byte btSkinCode, byte version, byte release, byte build, uint bgcolor, uint fgcolor)
        {
            this.FieldFC = new byte[] { 0x64 };
            this.FieldPD = new byte[] { 0x05, 0x00, 0x0A };
            byte[] local = new byte[10];
            local[0] = btSkinCode;
            local[1] = version;
            local[2] = release;
            local[3] = build;
            local[4] = (byte)((bgcolor >> 16) & 0xFF);
            local[5] = (byte)((bgcolor >> 8) & 0xFF);
            local[6] = (byte)((bgcolor) & 0xFF);
            local[7] = (byte)((fgcolor >> 16) & 0xFF);
            local[8] = (byte)((fgcolor >> 8) & 0xFF);
            local[9] = (byte)((fgcolor) & 0xFF);
            this.FieldINFO = local;
            this.BTSkinCode = btSkinCode;
            this.Version = version;
            this.Release = release;
            this.Build = build;
            this.BGColor = bgcolor;
            this.FGColor = fgcolor;
            


        }

        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public String ToString()
        {
            return "ResponseSkinEx";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(52)]
        new public IMessage Clone()
        {
            ResponseSkinEx cl = new ResponseSkinEx();
            byte[] aux = null;
            if (FieldPD != null)
            {
                aux = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; i++)
                {
                    aux[i] = FieldPD[i];
                }
            }
            cl.FieldPD = aux;
            byte[] aux2 = null;
            if (FieldINFO != null)
            {
                aux2 = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; i++)
                {
                    aux2[i] = FieldINFO[i];
                }
            }
            cl.FieldINFO = aux2;
            return cl;
        }

        #endregion
    }
}
