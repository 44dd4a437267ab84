/*
 * Builds an execute message that sets the default language code. The constructor writes the
 * header, a parameter byte of 1 matching the one-byte payload, and a zeroed payload. Init places
 * the code into that payload and into the property.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("3E6E9B3F-39CD-4ef3-84C4-0C71D3DCE03A")]
    public class ExecuteDefaultLanguage : DefaultLanguage, IMessage {
        public ExecuteDefaultLanguage()
            : base() {

            this.FieldFT = (byte)FunctionType.Execute;
            this.FieldFC = new byte[1] { (byte)Function.DefaultLanguage };
            this.FieldPD = new byte[1] { 1 }; // lung
            this.FieldINFO = new byte[1];
        }

        public ExecuteDefaultLanguage(byte defaultLanguageInsideGroupCode) : this(){
            this.Init(defaultLanguageInsideGroupCode);
        }

        [DispId(50)]
        public void Init(byte defaultLanguageInsideGroupCode) {
            // This writes into the array returned by FieldINFO instead of assigning a new one, so
            // the decoding setter does not run and the property is set on the next line. It needs
            // FieldINFO to hold at least one byte, as the constructor leaves it, and fails on a
            // null or empty payload.
            this.FieldINFO[0] = defaultLanguageInsideGroupCode;
            this.DefaultLanguageInsideGroupCode = defaultLanguageInsideGroupCode;
        }

        [DispId(51)]
        public new String ToString() {
            return "ExecuteDefaultLanguage";
        }

        [DispId(52)]
        public new IMessage Clone() {
            // The clone starts with its own zeroed payload, which the copied FieldINFO then
            // replaces.
            ExecuteDefaultLanguage msgClone = new ExecuteDefaultLanguage();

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
