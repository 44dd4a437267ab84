/*
 * PGImage records an image's id, its relative folder and its file name. PGImagesContainer
 * registers these records by id and loads the images on demand from basePath, then the folder,
 * then the name, through BTUtil under the container's caller id. Dispose passes that caller id to
 * BTUtil.SafeDisposeImages. GetImageList builds a WinForms ImageList for a list of ids and can
 * also report the index assigned to each id.
 */
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Represents an image
    /// </summary>
    internal class PGImage
    {
        /// <summary>
        /// Gets or sets the id.
        /// </summary>
        /// <value>The id.</value>
        internal string Id { get; set; }
        /// <summary>
        /// Gets or sets the path.
        /// </summary>
        /// <value>The path.</value>
        internal string Path { get; set; }
        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        internal string Name { get; set; }

        internal PGImage()
        {
            // A default image has empty strings in every field, not nulls.
            Id = string.Empty;
            Path = string.Empty;
            Name = string.Empty;
        }

        internal PGImage(string id, string path, string name)
        {
            Id = id;
            Path = path;
            Name = name;
        }
    }

    /// <summary>
    /// Represents a container of images
    /// </summary>
    internal class PGImagesContainer
    {
        private readonly string _callerId;
        private readonly string _basePath;
        /// <summary>
        /// Maps an image id to its PGImage.
        /// </summary>
        private readonly Hashtable _hImgTable = new Hashtable();

        internal PGImagesContainer(string callerId, string basePath)
        {
            _basePath = basePath;
            _hImgTable = new Hashtable();
            _callerId = callerId;
        }

        internal void Dispose()
        {
            BTUtil.SafeDisposeImages(_callerId);
        }

        internal bool AddImage(string id, string path, string name)
        {
            // The first registration of an id is kept, and a later duplicate returns false.
            if (_hImgTable.ContainsKey(id))
            {
                return false;
            }

            PGImage img = new PGImage(id, path, name);

            _hImgTable.Add(id, img);

            return true;
        }

        private PGImage GetImage(string id)
        {
            // Unknown ids give null rather than throwing.
            if (!_hImgTable.ContainsKey(id))
            {
                return null;
            }

            return (PGImage)_hImgTable[id];
        }
        /// <summary>
        /// Gets the BT image list.
        /// </summary>
        /// <param name="idList">List of ids.</param>
        /// <returns></returns>
        internal ImageList GetImageList(List<string> idList, out Dictionary<string, int> imageIndexes)
        {
            // Unknown ids are skipped, and the index counts only images that were added. For
            // example, ids "a", "x", "b" with "x" unregistered give a:0 and b:1.
            imageIndexes = new Dictionary<string, int>();
            int index = 0;

            ImageList imgList = new ImageList();

            foreach (string s in idList)
            {
                PGImage img = GetImage(s);
                if (img == null)
                {
                    continue;
                }
                // The file path is basePath, then Path, then Name. For example, "C:\p", "img" and
                // "a.png" give "C:\p\img\a.png".
                Image imToAdd = BTUtil.SafeLoadImage(_callerId, Path.Combine(_basePath, Path.Combine(img.Path, img.Name)));
                imgList.Images.Add(s, imToAdd);
                if (!imageIndexes.ContainsKey(s))
                {
                    imageIndexes.Add(s, index++);
                }
            }

            return imgList;
        }

        internal ImageList GetImageList(List<string> idList)
        {
            Dictionary<string, int> imgIndexes;
            // Same as the overload above, but the id-to-index map is discarded.
            return GetImageList(idList, out imgIndexes);
        }

        internal Image GetImageFromId(string id)
        {
            // Loads a single image, or returns null for an unknown id.
            PGImage img = GetImage(id);
            if (img == null)
            {
                return null;
            }
            return BTUtil.SafeLoadImage(_callerId, Path.Combine(_basePath, Path.Combine(img.Path, img.Name)));
        }
    }
}
