/*
 * Builds diagnostic request and response frames as byte-field messages on top of Message.
 * Diagnostic adds a DiagnosticState array that its FieldINFO setter keeps current. The ask and
 * response subclasses preset the FT, FC and PD header fields in their constructors.
 * ResponseDiagnostic also fills three INFO bytes from a caller's state array. Each Clone builds a
 * fresh instance of its own type, so the header comes from that constructor, and then copies PD
 * and INFO into new arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("9283DF8F-FA61-4b37-943C-3D713F18CA40")]
    public class Diagnostic : Message, IMessage, IParse
    {
        public Diagnostic()
        {
        }
        
        /// <summary>
        /// Set from any non-empty INFO, and in ResponseDiagnostic.Init from the caller's array,
        /// which may be null or of any length.
        /// </summary>
        [DispId(40)]
        public byte[] DiagnosticState { get; internal set; }

        /// <summary>
        /// Hides the base property, so assigning INFO through a Message reference skips the
        /// DiagnosticState update. A null or empty INFO leaves the previous state in place.
        /// </summary>
        [DispId(41)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                if (value != null && value.Length > 0)
                {
                    this.DiagnosticState = value;
                }
            }
        }

        [DispId(42)]
        public new string ToString()
        {
            return "Diagnostic";
        }

        /// <summary>
        /// FT and FC are not copied, so the clone keeps its constructor's values, and a null PD or
        /// INFO stays null. INFO is assigned through this class's setter, so the clone's
        /// DiagnosticState becomes the copied INFO array itself.
        /// </summary>
        [DispId(43)]
        public new IMessage Clone()
        {
            Diagnostic d = new Diagnostic();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            d.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            d.FieldINFO = data_;
            return d;
        }
    }

    [Guid("9C9CFC0B-8B62-45cf-93EA-C3DBD67AF9B7")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskDiagnostic : Diagnostic, IMessage, IParse
    {
        public AskDiagnostic()
        {
            this.FieldFT = 126;
            this.FieldFC = new byte[1];
            this.FieldFC[0] = 0x86;
            this.FieldPD = new byte[1];
            this.FieldPD[0] = 0x00;
        }

        [DispId(50)]
        public new string ToString()
        {
            return "AskDiagnostic";
        }

        /// <summary>
        /// The new AskDiagnostic supplies FT 126 and FC 0x86; only PD and INFO come from this
        /// instance.
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            AskDiagnostic a = new AskDiagnostic();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            a.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            a.FieldINFO = data_;
            return a;
        }

    }

    [Guid("C8E67AF9-48E2-4e0c-AC77-85E72C792AB1")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseDiagnostic : Diagnostic, IMessage, IParse
    {
        public ResponseDiagnostic()
        {
            this.FieldFT = 127;
            this.FieldFC = new byte[1];
            this.FieldFC[0] = 0x86;
            this.FieldPD = new byte[1];
            this.FieldPD[0] = 0x03;
            // The three zero bytes pass through the Diagnostic setter, so DiagnosticState starts
            // as that zeroed array rather than null.
            this.FieldINFO = new byte[3];
        }

        public ResponseDiagnostic(byte[] diagnosticState)
            : this()
        {
            Init(ref diagnosticState);
        }

        /// <summary>
        /// Only the first three bytes reach INFO, e.g. {1, 2, 3, 4} gives INFO {1, 2, 3}. A null or
        /// shorter array leaves INFO as it was.
        /// </summary>
        [DispId(50)]
        public void Init(ref byte[] diagnosticState)
        {
            if (diagnosticState != null && diagnosticState.Length >= 3)
            {
                FieldINFO = new byte[3];
                FieldINFO[0] = diagnosticState[0];
                FieldINFO[1] = diagnosticState[1];
                FieldINFO[2] = diagnosticState[2];
            }
            // Overwrites the value the setter just stored with the caller's whole array, the same
            // reference and not a copy, so later changes to that array show here.
            this.DiagnosticState = diagnosticState;
        }

        [DispId(51)]
        public new string ToString()
        {
            return "ResponseDiagnostic";
        }

        [DispId(52)]
        public new IMessage Clone()
        {
            ResponseDiagnostic r = new ResponseDiagnostic();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            r.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            r.FieldINFO = data_;
            return r;
        }
    }
}
