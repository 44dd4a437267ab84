/*
 * Builds an execute-type negative acknowledgement with a zero function code, a zero parameter byte
 * and no payload. ErrorCode comes from Nack's setter, so it stays 0 until a payload of at least
 * one byte is assigned.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("09C7C88B-02F5-4141-BB05-F9BB0FC3220E")]
    public class ExecuteNack : Nack, IMessage {
        public ExecuteNack()
            : base() {
            this.FieldFT = (byte)FunctionType.Execute;
            this.FieldFC = new byte[1] { 0 };
            this.FieldPD = new byte[1] { 0 };
        }
        
        [DispId(51)]
        public new String ToString() {
            return "ExecuteNack";
        }

        [DispId(52)]
        public new IMessage Clone() {
            // Only FieldPD and FieldINFO carry over. Function type and code come from the
            // constructor, so a clone gets the zero function code whatever this instance holds.
            ExecuteNack msgClone = new ExecuteNack();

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
