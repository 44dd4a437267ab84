/*
 * Base for the date messages, holding Day, Month and Year decoded from a four-byte FieldINFO
 * payload. Subclasses set the header fields and fill the payload through Init or by assignment.
 * Any assignment through a Date-typed reference, Clone included, runs the decoding setter below.
 * ToString and Clone hide the inherited members instead of overriding them, and re-listing
 * IMessage makes calls through that interface reach these versions.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [Guid("7DD5A66C-06A1-49db-8384-38430B4233AD")]
    public class Date : Message, IMessage {
        public Date()
            : base() {
        }

        [DispId(40)]
        public byte Day {
            get;
            internal set;
        }

        [DispId(41)]
        public byte Month {
            get;
            internal set;
        }

        [DispId(42)]
        public Int16 Year {
            get;
            internal set;
        }

        [DispId(43)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            // The array is stored first and decoded only if it has at least four bytes. Null or
            // shorter input is kept but leaves Day, Month and Year at their earlier values. Bytes
            // past the fourth are ignored.
            set {
                base.FieldINFO = value;
                if ((value != null) && (value.Length >= 4)) {
                    this.Day = this.FieldINFO[0];
                    this.Month = this.FieldINFO[1];
                    // The year is sent high byte first and is reordered low byte first for
                    // BitConverter, which matches on little-endian hosts. For example, bytes 0x01
                    // and 0x02 at positions 2 and 3 give Year 0x0102 = 258.
                    Byte[] year = new Byte[2];
                    year[1] = this.FieldINFO[2]; // MSB
                    year[0] = this.FieldINFO[3]; // LSB
                    this.Year = BitConverter.ToInt16(year, 0);
                }
            }
        }

        [DispId(44)]
        public new String ToString() {
            return "Date";
        }

        [DispId(45)]
        public new IMessage Clone() {
            Date msgClone = new Date();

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
