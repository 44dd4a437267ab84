using System;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
    //=======================================
    //=======================================
    //=======================================
    /// <summary>
    /// Clase Buffer Message Base, heredera de Mensaje
    /// esta va a ser heredada por todos las interfaces di Buffers para intercambiar datos
    /// </summary>
    [System.Runtime.InteropServices.Guid("E2245E96-EB1D-42f4-BB2B-3A4DD19CB5F1")]
    public class Buffer : Message, IMessage, IParse
    {
        #region Store
        [System.Runtime.InteropServices.DispId(40)]
        public Int16 Size { get; internal set; }
        #endregion
        [System.Runtime.InteropServices.DispId(41)]
        new public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length >= 2)
                {
                    byte[] intArray = new byte[2];
                    intArray[0] = FieldINFO[1];
                    intArray[1] = FieldINFO[0];
                    Size = (Int16)BitConverter.ToUInt16(intArray, 0);
                }
            }
        }

        //=======================================
        #region Metodos Publicos de IMessage
        /// <summary>
        /// este metodo va a devolver un string con el nombre de la clase
        /// </summary>
        [System.Runtime.InteropServices.DispId(42)]
        new public String ToString()
        {
            return "Buffer";
        }
        //=======================================
        /// <summary>
        /// este metodo va a realizar una copia de si mismo y lo devolvera con todas sus propiedades
        /// </summary>
        [System.Runtime.InteropServices.DispId(43)]
        new public IMessage Clone()
        {
            Buffer cl = new Buffer();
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
