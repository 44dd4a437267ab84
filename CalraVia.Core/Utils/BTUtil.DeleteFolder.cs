using System;
using System.IO;

namespace CalraVia.Core.Utils
{
    public static partial class BTUtil
    {
        /// <summary>Deletes the folder with all it holds; a missing folder or a failure is no error.</summary>
        public static void SafeDeleteDirectory(string path)
        {
            try
            {
                if (Directory.Exists(path))
                    Directory.Delete(path, true);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>Deletes the folder with all it holds, read-only files included.</summary>
        public static void ClearFolder(string path)
        {
            ClearFolder(path, DeleteOptions.DeleteReadActiveFiles);
        }
    }
}
