/*
 * Collects the files a conversion produces in the order added; GetFiles returns the live list, not
 * a copy.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class ManageFiles
    {
        private readonly List<ManageFile> _files = new List<ManageFile>();

        internal List<ManageFile> GetFiles
        {
            get { return _files; }
        }

        internal void AddManagedFile(ManageFile file)
        {
            _files.Add(file);
        }
    }
}
