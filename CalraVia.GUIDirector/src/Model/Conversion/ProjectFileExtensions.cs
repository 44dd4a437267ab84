/*
 * Keeps the project file extensions by id, and the first one added wins: AddProjectFileExtension
 * refuses a null extension, a null id or a repeated id by returning false. Several ids may share
 * one Name, so a single file name can map to more than one id.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class ProjectFileExtensions
    {
        private readonly Dictionary<string, ProjectFileExtension> _extensions = new Dictionary<string, ProjectFileExtension>();

        /// <summary>Adds the extension unless one of the same id is there already.</summary>
        internal bool AddProjectFileExtension(ProjectFileExtension extension)
        {
            if (extension == null || extension.Id == null || _extensions.ContainsKey(extension.Id))
                return false;
            _extensions.Add(extension.Id, extension);
            return true;
        }

        /// <summary>The ids of the extensions whose name is the file's extension.</summary>
        internal List<string> GetExtensionIdsByFileName(string fileName)
        {
            // The leading dot is dropped, so for "plant.XML" this gives "XML", which then matches
            // a Name of "xml" because the comparison ignores case.
            string name = System.IO.Path.GetExtension(fileName).TrimStart('.');
            var ids = new List<string>();
            foreach (ProjectFileExtension extension in _extensions.Values)
                if (string.Equals(extension.Name, name, System.StringComparison.OrdinalIgnoreCase))
                    ids.Add(extension.Id);
            return ids;
        }

        internal ProjectFileExtension GetExtension(string id)
        {
            ProjectFileExtension extension;
            return _extensions.TryGetValue(id, out extension) ? extension : null;
        }
    }
}
