/*
 * Builds a positive response reporting the default language code. The constructor sets the header,
 * a parameter byte of 1 for the one-byte payload, and a zeroed payload. Init replaces the payload
 * with a new one-byte array, which DefaultLanguage's setter decodes. Because the array is replaced
 * rather than written in place, Init also works after FieldINFO was set to null or empty.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("993FE315-C0D7-41c8-A129-E3DBE2DBBB7C")]
    public class ResponseDefaultLanguage : DefaultLanguage, IMessage {
        public ResponseDefaultLanguage()
            : base() {
            this.FieldFT = (byte)FunctionType.ResponsePositive;
            this.FieldFT = (byte)FunctionType.ResponsePositive;
            this.FieldFC = new byte[1] { (byte)Function.DefaultLanguage };
            this.FieldPD = new byte[1] { 1 }; // lung
            this.FieldINFO = new byte[1];
        }

        public ResponseDefaultLanguage(byte defaultLanguageInsideGroupCode)
            : this() {
            this.Init(defaultLanguageInsideGroupCode);
        }

        [DispId(50)]
        public void Init(byte defaultLanguageInsideGroupCode){
            // The assignment goes through the decoding setter, which already sets
            // DefaultLanguageInsideGroupCode to the same value as the next line.
            this.FieldINFO = new byte[] { defaultLanguageInsideGroupCode };
            this.DefaultLanguageInsideGroupCode = defaultLanguageInsideGroupCode;
        }

        [DispId(51)]
        public new String ToString() {
            return "ResponseDefaultLanguage";
        }

        [DispId(52)]
        public new IMessage Clone() {
            // Only FieldPD and FieldINFO are copied; the header values come from the constructor.
            ResponseDefaultLanguage msgClone = new ResponseDefaultLanguage();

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
