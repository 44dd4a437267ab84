using CalraVia.GUIDirector.Model.Conversion;

namespace CalraVia.GUIDirector.Model
{
    /// <summary>
    /// The project files of other formats that a device accepts (appParams device/director/prjFileExtensions and
    /// prjFileConversions); with none of them the device's own project conversion applies.
    /// </summary>
    internal class ConversionManager
    {
        internal ProjectFileExtensions ManagedExtension { get; set; }
        /// <summary>The extensions written as plain text in prjFileExtensions, when it holds no extension elements.</summary>
        internal string CustomFileExtensions { get; set; }
        internal ProjectFileConversions ProjectFileConversions { get; set; }

        internal bool UseDefaultPrjConversion
        {
            get { return ManagedExtension == null && ProjectFileConversions == null; }
        }
    }
}
