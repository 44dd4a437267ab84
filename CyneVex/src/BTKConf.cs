using System;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>Kind of a key object configurator.</summary>
    public enum enumBTKConfType { KeyConf_COLLECTION = 1 }

    /// <summary>
    /// Base of the configurators of a device or key object, with the values they may take.
    /// </summary>
    [Serializable]
    public abstract class ABaseConfigurator
    {
        public string Name { get; set; }
        public string Desc { get; set; }
        public string ConfValue { get; set; }
        public bool Visible { get; set; }
        public int Progressive { get; set; }
        public ConfigTypeEnum ConfigType { get; set; }
        public string DataType { get; set; }
        public string DefaultValue { get; set; }
        public string MinValue { get; set; }
        public string MaxValue { get; set; }
        public int Padding { get; set; }
        public int BTInstance { get; set; }
        public SafeObservableCollection<BTConfValue> BTConfValues { get; set; } = new SafeObservableCollection<BTConfValue>();

        public SafeObservableCollection<BTConfValue> GetBTConfValues() { return BTConfValues; }
    }

    /// <summary>
    /// A configurator as the catalogue defines it.
    /// </summary>
    [Serializable]
    public class CatalogueBTKConf : ABaseConfigurator
    {
        public int Index { get; set; }
        public bool Hidden { get; set; }
        public enumBTKConfType ConfType { get; set; }
        public string Key_Conf { get; set; }
        public string OID_KCONF { get; set; }
        public bool Enable { get; set; }
        public bool NeedAtSatatus { get; set; }
        public bool NormalAddress { get; set; }
        public bool PicoAddress { get; set; }
        public int ID_RT_Group { get; set; }

        public void AddBTKConfValues(BTConfValue value) { BTConfValues.Add(value); }
    }

    /// <summary>
    /// A configurator of a key object of the plant.
    /// </summary>
    [Serializable]
    public class BTKConf : CatalogueBTKConf
    {
    }
}
