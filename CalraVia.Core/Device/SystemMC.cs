namespace CalraVia.Core.Device
{
    /// <summary>A system that a catalogue device belongs to.</summary>
    [System.Serializable]
    public partial class SystemMC
    {
        public int IdSystem { get; set; }
        public string Desc { get; set; }
        public string XmlKeySystem { get; set; }
    }
}
