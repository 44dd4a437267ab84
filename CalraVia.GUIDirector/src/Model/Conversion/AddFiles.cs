/*
 * Collects the extra files of a conversion in the order added; GetFiles hands out the live list.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class AddFiles
    {
        private readonly List<AddFile> _files = new List<AddFile>();

        internal List<AddFile> GetFiles
        {
            get { return _files; }
        }

        internal void AddFile(AddFile file)
        {
            _files.Add(file);
        }
    }
}
