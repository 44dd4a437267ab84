/*
 * Maps extension ids to their conversion, one per id: adding a second conversion with the same
 * ExtensionId replaces the first. GetConversion returns null for an unknown id, and a null id
 * throws in either method.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class ProjectFileConversions
    {
        private readonly Dictionary<string, ProjectFileConversion> _conversions = new Dictionary<string, ProjectFileConversion>();

        internal void AddProjectFileConversion(ProjectFileConversion conversion)
        {
            _conversions[conversion.ExtensionId] = conversion;
        }

        internal ProjectFileConversion GetConversion(string extensionId)
        {
            ProjectFileConversion conversion;
            return _conversions.TryGetValue(extensionId, out conversion) ? conversion : null;
        }
    }
}
