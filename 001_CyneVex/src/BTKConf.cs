namespace CyneVex
{
    /// <summary>
    /// Base of the configurators of a key object.
    /// </summary>
    public abstract class ABaseConfigurator
    {
        public string Name { get; set; }
        public string ConfValue { get; set; }
        public bool Visible { get; set; }
    }

    /// <summary>
    /// A configurator as the catalogue defines it.
    /// </summary>
    public class CatalogueBTKConf : ABaseConfigurator
    {
        public int Index { get; set; }
        public bool Hidden { get; set; }
    }

    /// <summary>
    /// A configurator of a key object of the plant.
    /// </summary>
    public class BTKConf : CatalogueBTKConf
    {
    }
}
