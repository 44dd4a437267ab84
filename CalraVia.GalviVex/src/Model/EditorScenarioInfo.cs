using System.IO;
using System.Linq;
using CalraVia.Core.Misc;
using CalraVia.Core.Exceptions;


namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Contains the informations about configuration of an editor from scenario module
    /// </summary>
    internal class EditorScenarioInfo
    {
        /// <summary>
        /// Gets or sets the name of the project.
        /// </summary>
        /// <value>The name of the project.</value>
        internal string ProjectName { get; set; }
        /// <summary>
        /// Gets or sets the configuration file to open.
        /// </summary>
        /// <value>The configuration file to open.</value>
        internal string FileToOpen { get; set; }
        /// <summary>
        /// Gets a value indicating whether this editor is configured.
        /// </summary>
        /// <value><c>true</c> if this instance is configured; otherwise, <c>false</c>.</value>
        internal bool IsConfigured
        {
            get
            {
                return File.Exists(FileToOpen);
            }
        }
        internal EditorScenarioInfo(string pname, string ftoopen)
        {
            FileToOpen = ftoopen;
            ProjectName = pname;
        }
    }
}
