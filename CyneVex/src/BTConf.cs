using System;
using System.Collections.Generic;

namespace CyneVex
{
    /// <summary>A configurator of a device as the catalogue defines it (AS_ITEM_CONF).</summary>
    [Serializable]
    public class CatalogueBTConf : ABaseConfigurator
    {
        public string ID_RT_Business_Type { get; set; }
        public string ConfParameter { get; set; }
        public bool IsFilterConfig { get; set; }
        public bool IsAutomaticConfig { get; set; }

        public void AddBTConfValues(BTConfValue value) { BTConfValues.Add(value); }
    }

    /// <summary>A configurator of a device of the plant (RT_DEVICE_CONF).</summary>
    [Serializable]
    public class BTConf : CatalogueBTConf
    {
    }

    /// <summary>One value that a configurator may take (EN_CONF_RANGE), with the configurators it reveals.</summary>
    [Serializable]
    public class BTConfValue
    {
        private readonly List<string> _hiddenLinks = new List<string>();

        public string Name { get; set; }
        public string Desc { get; set; }
        public string Desc_Ext { get; set; }
        public string ConfValue { get; set; }
        public bool Confdefault { get; set; }
        public bool IsDefaultValue { get { return Confdefault; } }

        public void AddHiddenLinks(string link) { _hiddenLinks.Add(link); }
        public List<string> GetHiddenLinks() { return _hiddenLinks; }
    }
}
