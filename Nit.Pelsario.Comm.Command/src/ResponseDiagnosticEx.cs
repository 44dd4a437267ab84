/*
 * Builds a positive diagnostic response whose four-byte payload is a device byte followed by three
 * diagnostic state bytes, with parameter byte 4 giving that length. Init packs a device and a
 * state into the payload. The hiding FieldINFO setter splits an assigned payload into Device and
 * DiagnosticState. The constructor writes its zeroed payload through the base property, so neither
 * Device nor DiagnosticState is decoded from it.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("8F7666A0-89FC-4936-B710-ABAC73FDB567")]
    public class ResponseDiagnosticEx : Diagnostic, IMessage {
       [DispId(50)]
        public byte Device {
            get;
            internal set;
        }
        public ResponseDiagnosticEx()
            : base() {
            this.FieldFT = (byte)FunctionType.ResponsePositive;
            this.FieldFC = new byte[1] { (byte)Function.Diagnostic };
            this.FieldPD = new byte[1] { 4 }; // lung
            base.FieldINFO = new byte[4];
        }

        [DispId(51)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            set {
                base.FieldINFO = value;
                // The setter needs at least three bytes; shorter input is stored but leaves Device
                // and DiagnosticState unchanged. DiagnosticState gets every byte after the first,
                // so a four-byte payload yields three bytes and a three-byte payload only two.
                if ((value != null) && (value.Length >= 3)) {
                    this.Device = this.FieldINFO[0];

                    Byte[] ds = new Byte[this.FieldINFO.Length - 1];
                    for (int i = 0; i < ds.Length; i++) {
                        ds[i] = this.FieldINFO[i + 1];
                    }

                    this.DiagnosticState = ds;
                }
            }
        }

        public ResponseDiagnosticEx(byte device, byte[] diagnosticState)
            : this() {
            this.Init(device, ref diagnosticState);
        }

        [DispId(52)]
        public void Init(byte device, ref byte[] diagnosticState) {
            Byte[] aux = new Byte[4];
            aux[0] = device;

            // A null or shorter-than-three state changes nothing and raises no error. State bytes
            // beyond the third are left out of the payload.
            if ((diagnosticState != null) && (diagnosticState.Length >= 3)) {
                aux[1] = diagnosticState[0];
                aux[2] = diagnosticState[1];
                aux[3] = diagnosticState[2];

                base.FieldINFO = aux;
                this.Device = device;

                // DiagnosticState keeps the caller's whole array, so it can be longer than the
                // three bytes in FieldINFO. A clone decodes only those three.
                this.DiagnosticState = diagnosticState;
            }
        }

        [DispId(53)]
        public new String ToString() {
            return "ResponseDiagnosticEx";
        }

        [DispId(54)]
        public new IMessage Clone() {
            ResponseDiagnosticEx msgClone = new ResponseDiagnosticEx();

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
