/*
 * Builds a read request for the default-language function. The constructor sets the read function
 * type, the one-byte function code and a single zero parameter byte, and leaves FieldINFO unset. A
 * payload assigned later passes through DefaultLanguage's setter, which takes its first byte as
 * DefaultLanguageInsideGroupCode.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("7FC7D38E-4C1E-40c3-9FEA-3B550F7E140A")]
    public class AskDefaultLanguage : DefaultLanguage, IMessage {
        public AskDefaultLanguage()
            : base() {

            this.FieldFT = (byte)FunctionType.Read;
            this.FieldFC = new byte[1]{(byte)Function.DefaultLanguage};
            this.FieldPD = new byte[1] { 0 };
        }

        [DispId(50)]
        public new String ToString() {
            return "AskDefaultLanguage";
        }

        [DispId(51)]
        public new IMessage Clone() {
            // Function type and code come from the constructor, not from this object. FieldPD and
            // FieldINFO are copied into new arrays, and a null array stays null.
            AskDefaultLanguage msgClone = new AskDefaultLanguage();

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
