using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;

namespace Nit.Pelsario.MultimediaLib
{
    /// <summary>
    /// Turns images into the device's monochrome bitmaps. A .NFZ font file is a zip archive holding one image
    /// (PNG, BMP, GIF) a character, named by the character's unicode code in four hex digits ("0041.png").
    /// </summary>
    public class ImageConverter
    {
        public List<GraphicFont> GetGraphicObjectsFromNFZ(MemoryStream nfzStream)
        {
            List<GraphicFont> fonts = new List<GraphicFont>();
            using (ZipArchive archive = new ZipArchive(nfzStream, ZipArchiveMode.Read, true))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    if (entry.Length == 0)
                        continue;
                    MemoryStream imageStream = new MemoryStream();
                    using (Stream entryStream = entry.Open())
                        entryStream.CopyTo(imageStream);
                    Bitmap image = new Bitmap(imageStream);
                    GraphicFont font = new GraphicFont();
                    font.UnicodeName = Path.GetFileNameWithoutExtension(entry.Name).ToUpperInvariant();
                    font.OriginalImage = image;
                    font.ByteArray = GetMonochromeBytes(image);
                    fonts.Add(font);
                }
            }
            return fonts;
        }

        /// <summary>
        /// Packs the pixels one bit each, row by row without padding, most significant bit first; a pixel darker than half is set.
        /// </summary>
        private static byte[] GetMonochromeBytes(Bitmap image)
        {
            byte[] bytes = new byte[(image.Width * image.Height + 7) / 8];
            int bit = 0;
            for (int y = 0; y < image.Height; y++)
            {
                for (int x = 0; x < image.Width; x++, bit++)
                {
                    if (image.GetPixel(x, y).GetBrightness() < 0.5f)
                        bytes[bit / 8] |= (byte)(0x80 >> (bit % 8));
                }
            }
            return bytes;
        }
    }
}
