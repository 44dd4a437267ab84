using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;

namespace CalraVia.Core.Utils
{
    public static partial class BTUtil
    {
        static readonly Dictionary<string, List<Image>> _imagesByCaller = new Dictionary<string, List<Image>>();

        /// <summary>
        /// Loads the image file into memory (the file stays free) and keeps it under the caller's id
        /// until SafeDisposeImages; null if the file is missing or no image.
        /// </summary>
        public static Image SafeLoadImage(string callerId, string path)
        {
            try
            {
                Image image;
                using (var stream = new MemoryStream(File.ReadAllBytes(path)))
                using (var loaded = Image.FromStream(stream))
                    image = new Bitmap(loaded);
                lock (_imagesByCaller)
                {
                    List<Image> images;
                    if (!_imagesByCaller.TryGetValue(callerId, out images))
                        _imagesByCaller[callerId] = images = new List<Image>();
                    images.Add(image);
                }
                return image;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>Disposes the images that SafeLoadImage loaded for the caller.</summary>
        public static void SafeDisposeImages(string callerId)
        {
            List<Image> images;
            lock (_imagesByCaller)
            {
                if (!_imagesByCaller.TryGetValue(callerId, out images))
                    return;
                _imagesByCaller.Remove(callerId);
            }
            images.ForEach(image => image.Dispose());
        }

        /// <summary>True if the language (a code such as "ar" or "en-US") is written right to left.</summary>
        public static bool IsRtlLanguage(string languageCode)
        {
            try
            {
                return !string.IsNullOrEmpty(languageCode) && new CultureInfo(languageCode).TextInfo.IsRightToLeft;
            }
            catch (CultureNotFoundException)
            {
                return false;
            }
        }

        /// <summary>True if one of the two languages is written right to left and the other is not.</summary>
        public static bool IsRtlChanged(string oldLanguageCode, string newLanguageCode)
        {
            return IsRtlLanguage(oldLanguageCode) != IsRtlLanguage(newLanguageCode);
        }
    }
}
