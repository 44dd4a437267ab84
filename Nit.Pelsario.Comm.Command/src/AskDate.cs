/*
 * Builds a read request for the date function. The constructor fixes the function type, the
 * one-byte function code and a single zero parameter byte, and sets no payload. Date's FieldINFO
 * setter still applies, so a payload assigned later fills Day, Month and Year.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("E1478D76-B331-4592-8800-771B0841AF3E")]
    public class AskDate : Date, IMessage {
        public AskDate()
            : base() {

            this.FieldFT = (byte)FunctionType.Read;
            this.FieldFC = new byte[1] { (byte)Function.Date };
            this.FieldPD = new byte[1] { 0 };
        }

        [DispId(50)]
        public new String ToString() {
            return "AskDate";
        }

        [DispId(51)]
        public new IMessage Clone() {
            // The fresh instance already carries the read header. Only FieldPD and FieldINFO are
            // copied, byte by byte into new arrays, so the clone shares no array with this one and
            // null stays null.
            AskDate msgClone = new AskDate();

            Byte[] aux = null;
            if (this.FieldPD != null) {
                aux = new Byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++) {
                    aux[i] = this.FieldPD[i];
                }
            }
            msgClone.FieldPD = aux;

            aux = null;
            if (this.FieldINFO != null) {
                aux = new Byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++) {
                    aux[i] = this.FieldINFO[i];
                }
            }
            msgClone.FieldINFO = aux;

            return msgClone;
        }
    }
}
