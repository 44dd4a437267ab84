/*
 * Keeps a message payload and a separate copy of it in step. Every assignment to FieldINFO through
 * this class stores the array in the Message base and rebuilds AvailableFontsHeight as its own
 * array. Clone creates a plain AvailableFonts and copies FieldPD. It then assigns the copied
 * FieldINFO through the same setter, so the height array is rebuilt on the copy too.
 */
namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("FE7F8057-312C-4c54-AE57-F86F54A59CCC")]
    public class AvailableFonts : Message, IMessage, IParse
    {
        /// <summary>
        /// Filled by the FieldINFO setter below with the same bytes as FieldINFO, but in a separate
        /// array. Changing the elements of one array does not change the other.
        /// </summary>
        [DispId(40)]
        public byte[] AvailableFontsHeight { get; internal set; }

        [DispId(0x29)]
        public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if (base.FieldINFO != null)
                {
                    this.AvailableFontsHeight = new byte[base.FieldINFO.Length];
                    for (int i = 0; i < base.FieldINFO.Length; i++)
                    {
                        this.AvailableFontsHeight[i] = base.FieldINFO[i];
                    }
                }
                else
                {
                    // A null payload clears this array instead of leaving a stale one from an
                    // earlier assignment.
                    this.AvailableFontsHeight = null;
                }
            }
        }

        [DispId(0x2a)]
        public string ToString()
        {
            return "AvailableFonts";
        }

        [DispId(0x2b)]
        public IMessage Clone()
        {
            // Only FieldPD and FieldINFO are carried over. FieldFT and FieldFC are not taken from
            // this instance.
            AvailableFonts fonts = new AvailableFonts();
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
