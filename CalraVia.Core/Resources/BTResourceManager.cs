using System.Resources;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Base of the framework's resource managers.
    /// </summary>
    public partial class BTResourceManager : ResourceManager
    {
        /// <summary>Text variant id that the application sets on its resource managers.</summary>
        public bool TextID { get; set; }
    }
}
