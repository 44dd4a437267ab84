/*
 * Builds a positive response carrying a date, laid out as in ExecuteDate: parameter byte 4 for a
 * four-byte payload of day, month and a big-endian year. The constructor zeroes that payload. Init
 * fills a new payload, and Date's setter decodes it into Day, Month and Year.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("A0186DEB-03D5-43a3-B667-A5A2BB9203C2")]
    public class ResponseDate : Date, IMessage {
        public ResponseDate()
            : base() {

            this.FieldFT = (byte)FunctionType.ResponsePositive;
            this.FieldFC = new byte[1] { (byte)Function.Date };
            this.FieldPD = new byte[1] { 4 }; // lung
            this.FieldINFO = new byte[4];
        }

        public ResponseDate(byte day, byte month, UInt16 year)
            : this() {
            // Years above 32767 become negative in Year. The shift and byte casts in Init still
            // write the original two bytes, for example 0x9C and 0x40 for 40000.
            this.Init(day, month, (short)year);
        }

        [DispId(50)]
        public void Init(byte day, byte month, short year) {
            Byte[] aux = new Byte[4];
            aux[0] = day;
            aux[1] = month;
            aux[2] = (byte)(year >> 8);
            aux[3] = (byte)(year);

            this.FieldINFO = aux;

            this.Day = day;
            this.Month = month;
            this.Year = year;
        }

        [DispId(51)]
        public new String ToString() {
            return "ResponseDate";
        }

        [DispId(52)]
        public new IMessage Clone() {
            // Header values come from the constructor, so only the copied FieldPD and FieldINFO
            // reflect this instance.
            ResponseDate msgClone = new ResponseDate();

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
