/*
 * Base for the language audio track messages. It decodes a FieldINFO payload into Index,
 * LanguageIndex, AudioFlagsAndSampleBits, SampleFrequency and Samples. Subclasses set the header
 * and build payloads. A payload assigned through a LangAudioTrack-typed reference, Clone included,
 * is decoded by the setter below.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [Guid("8E4A1B4A-184B-44d8-923C-E8D3FCFA8BE9")]
    public class LangAudioTrack : Message, IMessage{
        public LangAudioTrack()
            : base() {
        }

        [DispId(40)]
        public Int16 Index {
            get;
            internal set;
        }

        [DispId(41)]
        public Byte LanguageIndex {
            get;
            internal set;
        }

        [DispId(42)]
        public Byte AudioFlagsAndSampleBits {
            get;
            internal set;
        }

        [DispId(43)]
        public Byte SampleFrequency {
            get;
            internal set;
        }

        [DispId(44)]
        public Byte[] Samples {
            get;
            internal set;
        }

        [DispId(45)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            set {
                // Payloads under five bytes are stored but leave each property at its earlier
                // value, and FieldPD is not touched here.
                base.FieldINFO = value;
                if ((value != null) && (value.Length >= 5)) {
                    // Index is big-endian on the wire. Bytes 0x12 and 0x34 are swapped into the
                    // low-byte-first order BitConverter expects on little-endian hosts, giving
                    // 0x1234. A first byte of 0x80 or more yields a negative Index.
                    Byte[] aux = new Byte[2];
                    aux[1] = this.FieldINFO[0]; // MSB
                    aux[0] = this.FieldINFO[1]; // LSB
                    this.Index = BitConverter.ToInt16(aux, 0);
                    this.LanguageIndex = this.FieldINFO[2];
                    this.AudioFlagsAndSampleBits = this.FieldINFO[3];
                    this.SampleFrequency = this.FieldINFO[4];
                    // Samples is a fresh array of everything after byte 4, so a five-byte payload
                    // gives an empty array, not null.
                    Byte[] samples = new Byte[this.FieldINFO.Length - 5];
                    for (int i = 5; i < this.FieldINFO.Length; i++) {
                        samples[i-5] = this.FieldINFO[i];
                    }
                    this.Samples = samples;
                }
            }
        }

        [DispId(46)]
        public new String ToString() {
            return "LangAudioTrack";
        }

        [DispId(47)]
        public new IMessage Clone() {
            LangAudioTrack msgClone = new LangAudioTrack();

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
