/*
 * Base for the default-language messages, whose payload is one byte exposed as
 * DefaultLanguageInsideGroupCode. The hiding FieldINFO setter keeps the stored array and the
 * property in step. This holds whenever a payload is assigned through a DefaultLanguage-typed
 * reference, including inside Clone.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [Guid("58F27DCA-6097-47e3-AFC7-8F65D4513585")]
    public class DefaultLanguage : Message, IMessage {
        public DefaultLanguage()
            : base() {
        }

        [DispId(40)]
        public byte DefaultLanguageInsideGroupCode {
            get;
            internal set;
        }

        [DispId(41)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            // A null or empty array is stored but leaves DefaultLanguageInsideGroupCode unchanged.
            // Only the first byte is read, and any further bytes stay in FieldINFO without being
            // decoded.
            set {
                base.FieldINFO = value;
                if ((value != null) && (value.Length > 0)) {
                this.DefaultLanguageInsideGroupCode = this.FieldINFO[0];
                }
            }
        }

        [DispId(42)]
        public new String ToString() {
            return "DefaultLanguage";
        }

        [DispId(43)]
        public new IMessage Clone() {
            // FieldPD and FieldINFO are copied into new arrays. The FieldINFO assignment decodes
            // the code again in the clone.
            DefaultLanguage msgClone = new DefaultLanguage();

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
