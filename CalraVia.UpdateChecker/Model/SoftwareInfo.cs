using System;

namespace CalraVia.UpdateChecker.Model
{
    /// <summary>The software whose newer versions the update check looks for.</summary>
    public class SoftwareInfo
    {
        public string SwFriendlyName { get; set; }
        public Version SwVersion { get; set; }
        public Status Status { get; set; }
        public Stage Stage { get; set; }
    }
}
