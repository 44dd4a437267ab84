namespace CyneVex
{
    /// <summary>
    /// Base of every device of the model, catalogue and plant alike.
    /// </summary>
    [System.Serializable]
    public abstract class ABaseDevice
    {
        public int ID_Device { get; set; }
        public string Name { get; set; }
        public string Desc { get; set; }
        public string Brand { get; set; }
        public string Line { get; set; }
        public int Slots { get; set; }
        public bool Is_Interface { get; set; }
    }
}
