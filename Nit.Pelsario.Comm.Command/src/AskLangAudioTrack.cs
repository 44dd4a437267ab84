/*
 * Builds a read request for the language audio track function with a one-byte zero FieldPD, unlike
 * the three-byte FieldPD of the execute and response forms. No payload is set here. A FieldINFO of
 * five or more bytes assigned later is split by LangAudioTrack's setter into Index, LanguageIndex,
 * flags, frequency and Samples.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("623860C1-8177-426a-A137-4138FF5B9BCB")]
    public class AskLangAudioTrack : LangAudioTrack, IMessage{
        public AskLangAudioTrack()
            : base() {
            this.FieldFT = (byte)FunctionType.Read;
            this.FieldFC = new byte[1]{(byte)Function.LangAudioTrack};
            this.FieldPD = new byte[1] { 0 };
        }

        [DispId(50)]
        public new String ToString() {
            return "AskLangAudioTrack";
        }

        [DispId(51)]
        public new IMessage Clone() {
            // FieldPD and FieldINFO are copied element by element. Assigning the copy to FieldINFO
            // runs the decoding setter again, so the clone's properties are rebuilt from its own
            // bytes.
            AskLangAudioTrack msgClone = new AskLangAudioTrack();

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
