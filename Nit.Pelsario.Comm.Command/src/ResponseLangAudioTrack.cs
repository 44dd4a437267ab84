/*
 * Builds a positive response carrying one language audio track, with the same payload layout as
 * the execute form. The payload is a big-endian 16-bit index, a language index, a flags byte, a
 * sample-frequency byte, then the samples. Init writes the payload and puts its length in the last
 * two bytes of the three-byte FieldPD. The hiding FieldINFO setter decodes an assigned payload
 * into the properties, and the parameterless constructor leaves zero length bytes and no payload.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("1A91C3D5-E4E9-41aa-92BC-E42494E80A41")]
    public class ResponseLangAudioTrack : LangAudioTrack, IMessage{
        public ResponseLangAudioTrack()
            : base() {
                this.FieldFT = (byte)FunctionType.ResponsePositive;
                this.FieldFC = new byte[1]{(byte)Function.LangAudioTrack};
                this.FieldPD = new byte[3]{5,0,0};
        }

        public ResponseLangAudioTrack(UInt16 index, Byte languageIndex, Byte audioFlagsAndSampleBits, Byte sampleFrequency, Byte[] samples): this()
        {
            // An index above 0x7FFF reaches Init as a negative short. Init casts it back to
            // UInt16, so the original bytes are written; for example, 0x8001 gives 0x80 and 0x01.
            this.Init((short)index, languageIndex, audioFlagsAndSampleBits, sampleFrequency, samples);
        }

        [DispId(51)]
        public void Init(Int16 index, Byte languageIndex, Byte audioFlagsAndSampleBits, Byte sampleFrequency, Byte[] samples)
        {
            long samplesLength = 0;
            if (samples != null){
                samplesLength = samples.Length;
            }

            // For 10 samples the length is 15, stored as 0x00 and 0x0F. Lengths over 65535 keep
            // only their low 16 bits.
            long lunghFieldINFO = samplesLength + 5;

            this.FieldFC = new byte[1]{(byte)Function.LangAudioTrack};
            this.FieldPD = new byte[3] { 5, (byte)(lunghFieldINFO >> 8), (byte)(lunghFieldINFO) };
            Byte[] aux = new Byte[5 + samplesLength];
            aux[0] = (byte)((UInt16)(index) >> 8);
            aux[1] = (byte)((UInt16)index);
            aux[2] = languageIndex;
            aux[3] = audioFlagsAndSampleBits;
            aux[4] = sampleFrequency;
            for (int i = 0; i < samplesLength; i++) {
                aux[5 + i] = samples[i];
            }

            // Writing the base property skips this class's decoding setter, and the properties are
            // set directly below. Samples holds the caller's array rather than the copy in the
            // payload.
            base.FieldINFO = aux;

            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }
        [DispId(52)]
        public new Byte[] FieldINFO {
            get {
                return base.FieldINFO;
            }
            set {
                base.FieldINFO = value;
                // Assigning a payload here leaves the FieldPD length bytes as they were. Under
                // five bytes nothing is decoded, and exactly five bytes give an empty Samples
                // array.
                if ((value != null) && (value.Length >= 5)) {
                    Byte[] aux = new Byte[2];
                    aux[1] = this.FieldINFO[0]; // MSB
                    aux[0] = this.FieldINFO[1]; // LSB
                    this.Index = BitConverter.ToInt16(aux, 0);
                    this.LanguageIndex = this.FieldINFO[2];
                    this.AudioFlagsAndSampleBits = this.FieldINFO[3];
                    this.SampleFrequency = this.FieldINFO[4];
                    Byte[] samples = new Byte[this.FieldINFO.Length - 5];
                    for (int i = 5; i < this.FieldINFO.Length; i++) {
                        samples[i-5] = this.FieldINFO[i];
                    }
                    this.Samples = samples;
                }
            }
        }

        [DispId(53)]
        public new String ToString() {
            return "ResponseLangAudioTrack";
        }

        [DispId(54)]
        public new IMessage Clone() {
            ResponseLangAudioTrack msgClone = new ResponseLangAudioTrack();

            // The fresh instance has FieldPD {5, 0, 0}, which the copied FieldPD replaces before
            // the payload is decoded.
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
