using System;

namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Helpers between the framework and the SDC components. In the SdcComponent assembly,
    /// since it names the components' types.
    /// </summary>
    public static class SDCCommonUtils
    {
        /// <summary>The SDC components' value of the framework's project XML action (the two enums share their names).</summary>
        public static SdcComponent.Interfaces.SetProjectXmlAction ConvertSetProjectXmlAction(CommonEnums.SetProjectXmlAction action)
        {
            return (SdcComponent.Interfaces.SetProjectXmlAction)Enum.Parse(typeof(SdcComponent.Interfaces.SetProjectXmlAction), action.ToString());
        }
    }
}
