/*
 * Builds a negative acknowledgement whose one-byte payload holds an error code. The constructor
 * sets function type 0x7d, a zero function code, parameter byte 1 and a zeroed payload. Init
 * reapplies the function code and parameter byte and writes the error code, which Nack's setter
 * also decodes.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("318E6C18-BADD-49f4-ADAE-390A8F34E284")]
    public class ExecuteNackEx : Nack, IMessage {
        public ExecuteNackEx()
            : base() {
            this.FieldFT = 0x7d;
            this.FieldFC = new byte[1] { 0x00 };
            this.FieldPD = new byte[1] { 0x01 };
            this.FieldINFO = new byte[1];
        }

        public ExecuteNackEx(byte errorCode) : this() {
            this.Init(errorCode);
        }

        [DispId(50)]
        public void Init(byte errorCode){
            // Resetting FC and PD restores the one-byte layout even if either was changed on this
            // instance after construction.
            this.FieldFC = new byte[1] { 0x00 };
            this.FieldPD = new byte[1] { 0x01 };
            this.FieldINFO = new byte[1] { errorCode };
            this.ErrorCode = errorCode;
        }

        [DispId(51)]
        public new String ToString() {
            return "ExecuteNackEx";
        }

        [DispId(52)]
        public new IMessage Clone() {
            ExecuteNackEx msgClone = new ExecuteNackEx();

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
