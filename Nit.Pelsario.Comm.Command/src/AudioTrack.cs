/*
 * Builds and parses audio-track frames. The information field starts with a 4-byte header: a
 * big-endian 16-bit index, a flags/sample-bits byte and a sample-frequency byte. Raw sample bytes
 * follow the header. AudioTrack holds the parsed properties and re-derives them whenever FieldINFO
 * is assigned. The Ask, Response and Execute variants share one frame code and differ in the
 * FieldFT byte (0x7E, 0x7F, 0x7D) and in their FieldPD length prefix: two bytes for the plain
 * forms and four for the Ex forms. Init encodes properties into FieldPD and FieldINFO, the
 * FieldINFO setter decodes them back, and Clone copies both byte fields into a fresh instance so
 * the setter rebuilds the properties.
 */
using System;
using Nit.Pelsario.Comm.Character;
using Nit.Pelsario.Comm;
using System.Runtime.InteropServices;


namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Base for every audio-track variant. It exposes the decoded header and samples, which are
    /// filled by the FieldINFO setter below or by a subclass Init.
    /// </summary>
    [Guid("6C8EB475-840F-41aa-BC75-869634953CB4")]  
    public class AudioTrack : Comm.Character.Message, Comm.Character.IMessage, Comm.Character.IParse
    {
        /// <summary>
        /// Decoded from FieldINFO bytes 0-1 as big-endian. Values of 0x8000 and above come out
        /// negative because the unsigned value is cast to Int16. The setter is internal, so outside
        /// this assembly the value changes only through FieldINFO or Init.
        /// </summary>
        [System.Runtime.InteropServices.DispId(40)]
        public Int16 Index { get; internal set; }
        /// <summary>
        /// Copied unchanged from FieldINFO byte 2; the code does not split it into separate flag
        /// and bit-count parts.
        /// </summary>
        [System.Runtime.InteropServices.DispId(41)]
        public byte AudioFlagsAndSampleBits { get; internal set; }
        /// <summary>
        /// Copied unchanged from FieldINFO byte 3.
        /// </summary>
        [System.Runtime.InteropServices.DispId(42)]
        public byte SampleFrequency { get; internal set; }
        /// <summary>
        /// Everything after the 4-byte header. A parsed array is empty, not null, when FieldINFO is
        /// exactly 4 bytes, but the subclass Init methods store the caller's reference, which may
        /// be null.
        /// </summary>
        [System.Runtime.InteropServices.DispId(43)]
        public Byte[] Samples { get; internal set; }
        /// <summary>
        /// Hides the base FieldINFO with 'new', so this parsing runs only when the assignment is
        /// made through a reference typed as AudioTrack, or through a subclass that repeats it.
        /// Through a base-typed reference the base setter is used and these properties are not
        /// refreshed.
        /// </summary>
        [System.Runtime.InteropServices.DispId(44)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                // Stores the raw bytes first; the parse below reads them back through the getter,
                // so the properties always describe the stored array.
                base.FieldINFO = value;

                // Null input, or input shorter than the 4-byte header, is stored but leaves Index,
                // flags, frequency and Samples at their previous values.
                if ((value != null) && (value.Length >= 4))
                {
                    // Swaps the two index bytes because BitConverter reads in host byte order; on
                    // a little-endian host the swap yields the big-endian value. For leading bytes
                    // 0x01 0x02 the buffer becomes {0x02, 0x01} and Index is 0x0102 = 258.
                    byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];
                    Index = (Int16)BitConverter.ToUInt16(FieldINFO0, 0);
                    AudioFlagsAndSampleBits = this.FieldINFO[2];
                    SampleFrequency = this.FieldINFO[3];
                    // Length - 4 cannot be negative because of the guard above; a 4-byte input
                    // gives an empty array.
                    byte[] tempSamples = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < this.FieldINFO.Length; i++)
                    {
                        tempSamples[i - 4] = FieldINFO[i];
                    }
                    Samples = tempSamples;
                }
            }
        }
        /// <summary>
        /// 'new' hides Object.ToString, so this fixed name is returned only through an
        /// AudioTrack-typed reference; through an object-typed reference the inherited ToString
        /// runs instead.
        /// </summary>
        [System.Runtime.InteropServices.DispId(45)]
        new public string ToString()
        {
            return "AudioTrack";
        }
        /// <summary>
        /// Returns a new AudioTrack holding independent copies of FieldPD and FieldINFO. Other
        /// frame fields are not copied and come from the new instance's construction.
        /// </summary>
        [System.Runtime.InteropServices.DispId(46)]
        new public IMessage Clone()
        {
            AudioTrack msg = new AudioTrack();
            byte[] tempArr = null;
            // A null FieldPD stays null in the copy rather than becoming an empty array.
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            // FieldPD is assigned before FieldINFO, so a setter that derives FieldPD from
            // FieldINFO (as ExecuteAudioTrackEx's does) has the last word.
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            // Assigning through msg.FieldINFO runs the parsing setter, which rebuilds Index,
            // flags, frequency and Samples in the copy.
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Request form with frame type 0x7E. It sets only the frame type, the frame code and a
    /// one-byte FieldPD of 0x00, and no FieldINFO, so its parsed properties keep their defaults.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("77E02BE6-1B1B-4ef2-B184-AF256BA52D6D")]  
    public class AskAudioTrack : AudioTrack, Comm.Character.IMessage, Comm.Character.IParse
    {
        public AskAudioTrack()
        {
            FieldFT = 0x7E;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            FieldPD = new byte[] { 0x00 };
        }
        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "AskAudioTrack";
        }
        /// <summary>
        /// Same copy logic as AudioTrack.Clone, but constructing an AskAudioTrack so the frame type
        /// and frame code come from its constructor. A null FieldINFO is copied as null.
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            AskAudioTrack msg = new AskAudioTrack();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Response form with frame type 0x7F. Its FieldPD carries ValueType_DWORD followed by a 2-byte
    /// big-endian length of FieldINFO.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("D704352A-7F00-4b76-8ED1-9F685664BDD7")]  
    public class ResponseAudioTrack : AudioTrack, Comm.Character.IMessage, Comm.Character.IParse
    {
        /// <summary>
        /// Until Init or the FieldINFO setter runs, the length in FieldPD is zero and there is no
        /// information field.
        /// </summary>
        public ResponseAudioTrack()
        {
            FieldFT = 0x7F;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, 0x00, 0x00 };
        }
        /// <summary>
        /// Does not chain to the parameterless constructor, because Init sets FieldFT, FieldFC and
        /// FieldPD itself. The UInt16 index is reinterpreted as Int16, so 0xFFFF becomes -1 and is
        /// encoded back as 0xFF 0xFF.
        /// </summary>
        public ResponseAudioTrack(UInt16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits, sampleFrequency, ref samples);
        }
        /// <summary>
        /// Encodes the header and samples into FieldINFO and writes their total length into
        /// FieldPD; a null samples array counts as zero samples. With 100 samples, fieldLength is
        /// 104 and FieldPD becomes {ValueType_DWORD, 0x00, 0x68}. Only the low 16 bits of the
        /// length fit in the two bytes.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, ref byte[] samples)
        {
            UInt32 samplesLength = 0;

            if (samples != null)
            {
                samplesLength = (UInt32)samples.Length;
            }

            UInt32 fieldLength = samplesLength + 4;
            FieldFT = 0x7F;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, (Byte)(fieldLength >> 8), (Byte)fieldLength };

            Byte[] FieldINFO = new byte[4 + samplesLength];

            // index >> 8 is an arithmetic shift on Int16, and the byte cast keeps the low 8 bits,
            // giving the big-endian pair that the setter reads back.
            FieldINFO[0] = (Byte)(index >> 8);
            FieldINFO[1] = (Byte)index;
            FieldINFO[2] = audioFlagsAndSampleBits;
            FieldINFO[3] = sampleFrequency;

            for (int i = 0; i < samplesLength; i++)
            {
                FieldINFO[4 + i] = samples[i];
            }

            // base.FieldINFO is AudioTrack's setter, which already parses the header. The
            // assignments that follow then replace Samples with the caller's array, or null,
            // instead of the parsed copy.
            base.FieldINFO = FieldINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }
        /// <summary>
        /// Repeats AudioTrack's parsing so that assignment through a ResponseAudioTrack-typed
        /// reference also refreshes the properties. FieldPD is not recomputed here.
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];
                    Index = (Int16)BitConverter.ToUInt16(FieldINFO0, 0);
                    AudioFlagsAndSampleBits = this.FieldINFO[2];
                    SampleFrequency = this.FieldINFO[3];
                    byte[] tempSamples = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < this.FieldINFO.Length; i++)
                    {
                        tempSamples[i - 4] = FieldINFO[i];
                    }
                    Samples = tempSamples;
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ResponseAudioTrack";
        }
        /// <summary>
        /// The ResponseAudioTrack setter leaves FieldPD alone, so the copied length prefix is kept
        /// exactly as it was.
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ResponseAudioTrack msg = new ResponseAudioTrack();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Execute form with frame type 0x7D. Otherwise it encodes and parses like ResponseAudioTrack,
    /// with the same 2-byte length in FieldPD.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("CADC6996-F9CB-4121-A3D3-B56ADE81B35B")]  
    public class ExecuteAudioTrack : AudioTrack, Comm.Character.IMessage, Comm.Character.IParse
    {
        public ExecuteAudioTrack()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, 0x00, 0x00 };
        }
        public ExecuteAudioTrack(UInt16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits, sampleFrequency, ref samples);
        }
        /// <summary>
        /// Same encoding as ResponseAudioTrack.Init apart from the frame type. For example, 10
        /// samples give fieldLength 14, stored as 0x00 0x0E.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, ref byte[] samples)
        {
            UInt32 samplesLength = 0;

            if (samples != null)
            {
                samplesLength = (UInt32)samples.Length;
            }

            UInt32 fieldLength = samplesLength + 4;
            FieldFT = 0x7D;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[3] { CharacterParam.ValueType_DWORD, (Byte)(fieldLength >> 8), (Byte)fieldLength };

            Byte[] FieldINFO = new byte[4 + samplesLength];

            FieldINFO[0] = (Byte)(index >> 8);
            FieldINFO[1] = (Byte)index;
            FieldINFO[2] = audioFlagsAndSampleBits;
            FieldINFO[3] = sampleFrequency;

            for (int i = 0; i < samplesLength; i++)
            {
                FieldINFO[4 + i] = samples[i];
            }

            // Goes through AudioTrack's setter rather than this class's, but both parse the header
            // the same way.
            base.FieldINFO = FieldINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];
                    Index = (Int16)BitConverter.ToUInt16(FieldINFO0, 0);
                    AudioFlagsAndSampleBits = this.FieldINFO[2];
                    SampleFrequency = this.FieldINFO[3];
                    byte[] tempSamples = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < this.FieldINFO.Length; i++)
                    {
                        tempSamples[i - 4] = FieldINFO[i];
                    }
                    Samples = tempSamples;
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ExecuteAudioTrack";
        }
        /// <summary>
        /// Copies FieldPD before FieldINFO; this class's setter does not touch FieldPD, so the
        /// copied prefix survives.
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ExecuteAudioTrack msg = new ExecuteAudioTrack();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Response form whose FieldPD uses ValueType_DDWORD with a 4-byte big-endian length, so
    /// lengths above 65535 are represented in full.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("098036AA-7609-49F0-A948-F8C097FF0E6B")]  
    public class ResponseAudioTrackEx : AudioTrack, Comm.Character.IMessage, Comm.Character.IParse
    {
        public ResponseAudioTrackEx()
        {
            FieldFT = 0x7F;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[5] { CharacterParam.ValueType_DDWORD, 0x00, 0x00, 0x00, 0x00 };
        }
        public ResponseAudioTrackEx(UInt16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits, sampleFrequency, ref samples);
        }
        /// <summary>
        /// Writes all four bytes of fieldLength. For example, 70000 samples give 70004 =
        /// 0x00011174, stored as 0x00, 0x01, 0x11, 0x74. FieldINFO is sized from the same
        /// samplesLength + 4 sum.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, ref byte[] samples)
        {
            UInt32 samplesLength = 0;

            if (samples != null)
            {
                samplesLength = (UInt32)samples.Length;
            }

            UInt32 fieldLength = samplesLength + 4;
            FieldFT = 0x7F;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[5] { CharacterParam.ValueType_DDWORD, (Byte)(fieldLength >> 24), (Byte)(fieldLength >> 16), (Byte)(fieldLength >> 8), (Byte)(fieldLength) };

            Byte[] FieldINFO = new byte[4 + samplesLength];

            FieldINFO[0] = (Byte)(index >> 8);
            FieldINFO[1] = (Byte)index;
            FieldINFO[2] = audioFlagsAndSampleBits;
            FieldINFO[3] = sampleFrequency;

            for (int i = 0; i < samplesLength; i++)
            {
                FieldINFO[4 + i] = samples[i];
            }
                        
            base.FieldINFO = FieldINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }
        /// <summary>
        /// Parses like AudioTrack's setter and, as in the 2-byte response form, leaves FieldPD
        /// unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];
                    Index = (Int16)BitConverter.ToUInt16(FieldINFO0, 0);
                    AudioFlagsAndSampleBits = this.FieldINFO[2];
                    SampleFrequency = this.FieldINFO[3];
                    byte[] tempSamples = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < this.FieldINFO.Length; i++)
                    {
                        tempSamples[i - 4] = FieldINFO[i];
                    }
                    Samples = tempSamples;
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ResponseAudioTrackEx";
        }
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ResponseAudioTrackEx msg = new ResponseAudioTrackEx();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    /// <summary>
    /// Execute form with frame type 0x7D and a 4-byte FieldPD length. Unlike the other variants,
    /// its FieldINFO setter also rebuilds FieldPD.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("76E6AFD9-C3B5-4C96-BE44-2B54F50B6AE0")]  
    public class ExecuteAudioTrackEx : AudioTrack, Comm.Character.IMessage, Comm.Character.IParse
    {
        public ExecuteAudioTrackEx()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[5] { CharacterParam.ValueType_DDWORD, 0x00, 0x00, 0x00, 0x00 };
        }
        public ExecuteAudioTrackEx(UInt16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits, sampleFrequency, ref samples);
        }
        /// <summary>
        /// Same as ResponseAudioTrackEx.Init apart from the frame type. base.FieldINFO bypasses
        /// this class's setter, so FieldPD keeps the value computed just before.
        /// </summary>
        [System.Runtime.InteropServices.DispId(50)]
		public void Init(Int16 index, byte audioFlagsAndSampleBits, byte sampleFrequency, ref byte[] samples)
        {
            UInt32 samplesLength = 0;

            if (samples != null)
            {
                samplesLength = (UInt32)samples.Length;
            }

            UInt32 fieldLength = samplesLength + 4;
            FieldFT = 0x7D;
            FieldFC = new byte[] { MessageValues.AudioTrackFrameCode }; // 't' = 0x74
            // 最大长度区.
            FieldPD = new byte[5] { CharacterParam.ValueType_DDWORD, (Byte)(fieldLength >> 24), (Byte)(fieldLength >> 16), (Byte)(fieldLength >> 8), (Byte)(fieldLength) };

            Byte[] FieldINFO = new byte[4 + samplesLength];

            FieldINFO[0] = (Byte)(index >> 8);
            FieldINFO[1] = (Byte)index;
            FieldINFO[2] = audioFlagsAndSampleBits;
            FieldINFO[3] = sampleFrequency;

            for (int i = 0; i < samplesLength; i++)
            {
                FieldINFO[4 + i] = samples[i];
            }

            base.FieldINFO = FieldINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }
        [System.Runtime.InteropServices.DispId(51)]
        new public Byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    byte[] FieldINFO0 = new byte[2];
                    FieldINFO0[1] = this.FieldINFO[0];
                    FieldINFO0[0] = this.FieldINFO[1];
                    Index = (Int16)BitConverter.ToUInt16(FieldINFO0, 0);
                    AudioFlagsAndSampleBits = this.FieldINFO[2];
                    SampleFrequency = this.FieldINFO[3];
                    byte[] tempSamples = new byte[this.FieldINFO.Length - 4];
                    for (int i = 4; i < this.FieldINFO.Length; i++)
                    {
                        tempSamples[i - 4] = FieldINFO[i];
                    }
                    Samples = tempSamples;

                    // Recomputes FieldPD from the actual FieldINFO length, 4 header bytes plus the
                    // samples. For an 8-byte FieldINFO it becomes {ValueType_DDWORD, 0x00, 0x00,
                    // 0x00, 0x08}. Input shorter than 4 bytes leaves FieldPD untouched.
                    UInt32 FieldINFOLength = Convert.ToUInt32(this.FieldINFO.Length);
                    this.FieldPD = new byte[] { CharacterParam.ValueType_DDWORD, (Byte)(FieldINFOLength >> 24), (Byte)(FieldINFOLength >> 16), (Byte)(FieldINFOLength >> 8), (Byte)(FieldINFOLength) };
                }
            }
        }
        [System.Runtime.InteropServices.DispId(52)]
        new public string ToString()
        {
            return "ExecuteAudioTrackEx";
        }
        /// <summary>
        /// FieldINFO is assigned after FieldPD, so whenever the copied FieldINFO is at least 4
        /// bytes, the copy's FieldPD is regenerated from it and replaces the copied prefix.
        /// </summary>
        [System.Runtime.InteropServices.DispId(53)]
        new public IMessage Clone()
        {
            ExecuteAudioTrackEx msg = new ExecuteAudioTrackEx();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
}
