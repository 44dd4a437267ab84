using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    //=======================================
    //=======================================
    //=======================================
    /// <summary>
    /// Clase Ask Buffer
    /// </summary>
    [Guid("75C3129A-AFF0-4713-AD31-61565590C3DB")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskBuffer : Buffer, IMessage, IParse
    {
        public AskBuffer() :
            base()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[]{0x60};
            this.FieldPD = new byte[]{0x00};
        }
        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(45)]
        new public String ToString()
        {
            return "AskBuffer";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(46)]
        new public IMessage Clone()
        {
            AskBuffer cl = new AskBuffer();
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
    /// Clase Respsonse Buffer
    /// </summary>
    [Guid("861A0555-83FD-4ef5-A4F6-FA97DB1A8D86")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseBuffer : Buffer, IMessage, IParse
    {
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseBuffer() :
            base()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x60 };
            this.FieldPD = new byte[] { 0x02 };
            this.FieldINFO = new byte[] {0x00,0x00};
        }
        //=======================================
        /// <summary>
        /// este es el constructor de la clase
        /// </summary>
        public ResponseBuffer(UInt16 size)
        {
            Init((Int16)size);
        }
        //=======================================
        /// <summary>
        /// este es el inicializador de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(45)]
        public void Init(Int16 size)
        {

            this.FieldFT = 127;
            this.FieldFC = new byte[] { 0x60 };
            this.FieldPD = new byte[] { 0x02 };
            byte[] local = new byte[2];
            local[0] = (byte)(size >> 8);
            local[1] = (byte)size;
            this.FieldINFO = local;
            this.Size = size;
        }
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(46)]
        new public String ToString()
        {
            return "ResponseBuffer";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(47)]
        new public IMessage Clone()
        {
            ResponseBuffer cl = new ResponseBuffer();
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
