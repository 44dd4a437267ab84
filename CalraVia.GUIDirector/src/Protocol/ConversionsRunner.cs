using System.IO;
using System.Xml;
using CalraVia.Converters.XmlToXml;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Protocol
{
    /// <summary>
    /// The conversions of a device's configuration between the device's format and the project: by the device's
    /// XSLT rules (director/prjConversion: conf2prj on upload, prj2conf on download), in the device's folder.
    /// </summary>
    internal static class ConversionsRunner
    {
        internal enum ConversionType
        {
            Upload,
            Download
        }

        /// <summary>Converts the XML by the device's rules of the direction; without rules the XML stays as it is.</summary>
        internal static void ExecXmlConversion(DeviceAttributes deviceAttributes, ConversionType conversionType,
            XmlDocument input, out XmlDocument output)
        {
            string rulesFileName = conversionType == ConversionType.Upload ? deviceAttributes.Conf2PrjFileName : deviceAttributes.Prj2ConfFileName;
            if (string.IsNullOrEmpty(rulesFileName))
            {
                output = input;
                return;
            }
            ExecXmlConversion(Path.Combine(deviceAttributes.DeviceFolder, rulesFileName), input, out output);
        }

        internal static void ExecXmlConversion(string rulesFileName, XmlDocument input, out XmlDocument output)
        {
            string folder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(folder);
                string xmlPath = Path.Combine(folder, "conf.xml");
                input.Save(xmlPath);
                var converter = new Converter();
                converter.Init(xmlPath, Path.Combine(folder, "converted"), rulesFileName, Localize.CommonResManager);
                converter.Convert();
                output = new XmlDocument();
                output.Load(xmlPath);
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(folder);
            }
        }

        /// <summary>The text conversion of an upload (director/txtConversion/txt2prj), for the devices that define one.</summary>
        internal static void ExecTxtConversionForUpload(DeviceDataFlowHelper deviceDataFlowHelper, DeviceAttributes deviceAttributes)
        {
            if (deviceAttributes.TxtConversionNodeUp == null)
                return;
            throw new System.NotSupportedException("txt2prj conversion needs CalraVia.Converters.Txt, which is not in this build");
        }
    }
}
