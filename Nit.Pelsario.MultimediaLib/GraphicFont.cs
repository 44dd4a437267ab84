using System.Drawing;

namespace Nit.Pelsario.MultimediaLib
{
    /// <summary>
    /// One character of a font file: its code, its glyph image and the glyph as the device takes it.
    /// </summary>
    public class GraphicFont
    {
        /// <summary>Unicode code of the character, four hex digits ("0041").</summary>
        public string UnicodeName { get; set; }

        /// <summary>The glyph as read from the font file.</summary>
        public Image OriginalImage { get; set; }

        /// <summary>The glyph, one bit a pixel row by row, most significant bit first, set for a dark pixel.</summary>
        public byte[] ByteArray { get; set; }
    }
}
