/*
 * Base for negative acknowledgements, exposing the first payload byte as ErrorCode. Its hiding
 * FieldINFO setter keeps ErrorCode in step with any payload assigned through a Nack-typed
 * reference, including the one Clone copies.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [Guid("772AE1AB-525D-424e-8C61-1BF605394FEE")]
    public class Nack : Message, IMessage {
        public Nack()
            : base() {
        }

        [DispId(40)]
        public byte ErrorCode {
            get;
            internal set;
        }

        [DispId(41)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            set {
                // Null or empty input is stored but keeps the previous ErrorCode. Bytes after the
                // first are kept but not decoded.
                base.FieldINFO = value;
                if ((value != null) && (value.Length > 0)) {
                this.ErrorCode = this.FieldINFO[0];
                }
            }
        }

        [DispId(42)]
        public new String ToString() {
            return "Nack";
        }

        [DispId(43)]
        public new IMessage Clone() {
            // Nack's own constructor sets no header fields. Beyond what Message sets, the clone
            // gets only the copied FieldPD and FieldINFO.
            Nack msgClone = new Nack();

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
