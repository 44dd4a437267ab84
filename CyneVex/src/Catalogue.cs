using System;

namespace CyneVex
{
    /// <summary>An icon of the catalogue (EN_ICON).</summary>
    [Serializable]
    public class BTIcon
    {
        public int Id_Icon { get; set; }
        public string Desc { get; set; }
        public string Icon_File { get; set; }
    }

    /// <summary>An icon allowed for a key object, with its subtype (AS_ICON_KO).</summary>
    [Serializable]
    public class BTIconKO
    {
        public int Id_Icon { get; set; }
        public int KeyObject { get; set; }
        public int SubType { get; set; }
        public int Modifiable { get; set; }
        public string Desc { get; set; }
    }

    /// <summary>A brand of the catalogue (EN_BRAND).</summary>
    [Serializable]
    public class Brand
    {
        public int Id_Brand { get; set; }
        public string Brand_Name { get; set; }
    }

    /// <summary>A line of a brand (EN_LINE).</summary>
    [Serializable]
    public class Line
    {
        public int Id_Line { get; set; }
        public string Line_Name { get; set; }
    }

    /// <summary>A device family of the catalogue (EN_OBJECT_DEVICE_FAMILY).</summary>
    [Serializable]
    public class CatalogueBTFamily
    {
        public int ID_Family { get; set; }
        public string Name { get; set; }
        public string Descr { get; set; }
        public int Progressive { get; set; }
    }

    /// <summary>An item of the catalogue (EN_ITEM).</summary>
    [Serializable]
    public class BTItem
    {
    }
}
