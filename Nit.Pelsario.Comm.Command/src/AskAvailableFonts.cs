/*
 * Builds a fixed outgoing request on the AvailableFonts base. The constructor sets FieldFT 0x7e, a
 * single FieldFC byte 120 and a one-byte zero FieldPD. Clone reproduces the message by building a
 * new instance and copying its payload arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), Guid("DF25F1C1-C4F5-4b8c-AD31-244F7075CAAA")]
    public class AskAvailableFonts : AvailableFonts, IMessage, IParse
    {
        /// <summary>
        /// This constructor is the only source of the header values. Clone relies on it for FieldFT
        /// and FieldFC and copies just FieldPD and FieldINFO.
        /// </summary>
        public AskAvailableFonts()
        {
            base.FieldFT = 0x7e;
            base.FieldFC = new byte[] { 120 };
            base.FieldPD = new byte[1];
        }

        [DispId(0x2d)]
        public string ToString()
        {
            return "AskAvailableFonts";
        }

        [DispId(0x2e)]
        public IMessage Clone()
        {
            AskAvailableFonts fonts = new AskAvailableFonts();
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
            // This assignment resolves to the AvailableFonts FieldINFO property, so it also
            // rebuilds AvailableFontsHeight on the copy. A null source leaves both null.
            fonts.FieldINFO = buffer2;
            return fonts;
        }
    }
}
