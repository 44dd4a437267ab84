using System.Collections.Generic;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>The extras of a device's project (appParams device/extra/project): the dir of the project XML's extra and the others.</summary>
    internal class ProjectFileDefinition
    {
        internal string ProjectXmlDir { get; set; }
        internal List<ExtraItemDefinition> ExtraDefinitions { get; set; }
    }
}
