/*
 * Builds an execute message carrying a date. The constructor fixes the header, with a parameter
 * byte of 4 matching the payload length, and a zeroed four-byte payload, so Day, Month and Year
 * start at 0. Init writes the day, the month and a big-endian year into a fresh payload, which
 * Date's setter decodes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("1C04ACDA-68DC-443b-95AC-3AB707E72AA4")]
    public class ExecuteDate : Date, IMessage {
        public ExecuteDate()
            : base() {
            this.FieldFT = (byte)FunctionType.Execute;
            this.FieldFC = new byte[1] { (byte)Function.Date };
            this.FieldPD = new byte[1] { 4 }; // lung
            this.FieldINFO = new byte[4];
        }

        public ExecuteDate(byte day, byte month, ushort year)
            : this() {
            // The year is reinterpreted as signed, so 40000 (0x9C40) becomes -25536. Init still
            // writes the bytes 0x9C and 0x40, so the payload keeps all 16 bits while Year reads
            // negative.
            this.Init(day, month, (short)year);
        }

        [DispId(50)]
        public void Init(byte day, byte month, short year) {
            // Byte 2 takes the high byte and byte 3 the low byte; the shift and byte cast keep
            // exactly those 8 bits. For example, 258 gives 0x01 then 0x02.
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
            return "ExecuteDate";
        }

        [DispId(52)]
        public new IMessage Clone() {
            ExecuteDate msgClone = new ExecuteDate();
            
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
