/*
 * Builds the reply message on the AvailableFonts base, with FieldFT 0x7f and FieldFC byte 120. The
 * supplied bytes are carried in FieldINFO and their count is stored in FieldPD. Init does the
 * encoding and assigns through the AvailableFonts setter, so AvailableFontsHeight mirrors the
 * payload. Clone creates a default instance and copies FieldPD and FieldINFO into it.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), Guid("C7E052DB-0EA3-44b0-98B6-3B3723514F70")]
    public class ResponseAvailableFonts : AvailableFonts, IMessage, IParse
    {
        /// <summary>
        /// The parameterless constructor does not assign FieldPD; only Init fills it.
        /// </summary>
        public ResponseAvailableFonts()
        {
            base.FieldFT = 0x7f;
            base.FieldFC = new byte[] { 120 };
        }

        /// <summary>
        /// This constructor does not chain to the parameterless one, so Init alone supplies FieldFT
        /// and FieldFC.
        /// </summary>
        public ResponseAvailableFonts(byte[] availableFontsHeight)
        {
            this.Init(ref availableFontsHeight);
        }

        [DispId(0x2d)]
        public void Init(ref byte[] availableFontsHeight)
        {
            base.FieldFT = 0x7f;
            base.FieldFC = new byte[] { 120 };
            if (availableFontsHeight != null)
            {
                // BitConverter writes the int count in host byte order, so FieldPD is four bytes
                // long. Three entries give {3, 0, 0, 0} on a little-endian host.
                byte[] bytes = BitConverter.GetBytes(availableFontsHeight.Length);
                this.FieldPD = bytes;
                int newSize = availableFontsHeight.Length;
                byte[] buffer = new byte[newSize];
                for (int i = 0; i < availableFontsHeight.Length; i++)
                {
                    buffer[i] = availableFontsHeight[i];
                }
                // This.FieldINFO resolves to the AvailableFonts setter, which copies the buffer
                // again into AvailableFontsHeight.
                this.FieldINFO = buffer;
            }
            else
            {
                // The null branch leaves FieldPD as it was before Init. The setter call below
                // would also set AvailableFontsHeight to null on its own.
                this.AvailableFontsHeight = null;
                this.FieldINFO = null;
            }
        }

        [DispId(0x2e)]
        public string ToString()
        {
            return "ResponseAvailableFonts";
        }

        [DispId(0x2f)]
        public IMessage Clone()
        {
            ResponseAvailableFonts fonts = new ResponseAvailableFonts();
            byte[] buffer = null;
            if (this.FieldPD != null)
            {
                buffer = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    buffer[i] = this.FieldPD[i];
                }
            }
            fonts.FieldPD = buffer;
            byte[] buffer2 = null;
            if (this.FieldINFO != null)
            {
                buffer2 = new byte[this.FieldINFO.Length];
                for (int j = 0; j < this.FieldINFO.Length; j++)
                {
                    buffer2[j] = this.FieldINFO[j];
                }
            }
            fonts.FieldINFO = buffer2;
            return fonts;
        }
    }
}
