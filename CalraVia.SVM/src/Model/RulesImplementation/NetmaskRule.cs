using System;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation
{
    // <summary>
    // Rule to validate networks
    // </summary>
    internal class NetmaskRule : Rule
    {
        // <summary>
        // Constructor of NetmaskRule class
        // </summary>
        // <param name="n">The 'netmaskRuleType' XmlNode to parse</param>
        internal NetmaskRule(XmlNode n) : base(n, RuleType.NetMask)
        {
            XmlNode leaf = n.SelectSingleNode("leaf");
            if (leaf == null)
                throw new BTException(string.Format("Subnode {0} mandatory for {1} rule", "leaf", RuleType.NetMask));
            _xPath = RuleParser.ParseNodeIdentifier(leaf);
        }

        private readonly NodesIdentifier _xPath;

        // <summary>
        // Validate the Netmask rule
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            foreach (DynamicValidationInfos info in SVMUtility.RetrieveValues(doc, _xPath))
            {
                UInt32 mask;
                if (TryParseIPv4(info.Value, out mask) && IsNetmask(mask))
                    continue;
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                item.ItemValidityDescription = GetErrorMessage(new[] { info.Value, GetLeafDescription(htDescription, _xPath.GetWrongLeaf()) });
                item.DataSource = GetWrongLeafDataSource(_xPath);
                item.RelativeLeaf = GetWrongLeafLeaf(_xPath);
                item.ItemId = info.Id;
                item.Leaf = GetWrongLeaf(_xPath);
                item.AbsolutePath = info.XPath;
                projectValidity.Add(item);
            }
            return projectValidity;
        }

        // <summary>
        // Reads a dotted IPv4 address of four bytes
        // </summary>
        internal static bool TryParseIPv4(string value, out UInt32 address)
        {
            address = 0;
            string[] parts = value == null ? new string[0] : value.Split('.');
            if (parts.Length != 4)
                return false;
            foreach (string part in parts)
            {
                byte b;
                if (part.Length == 0 || part.Length > 3 || !Byte.TryParse(part, System.Globalization.NumberStyles.None, null, out b))
                    return false;
                address = (address << 8) | b;
            }
            return true;
        }

        // <summary>
        // True if the ones of the mask are contiguous from the top bit
        // </summary>
        internal static bool IsNetmask(UInt32 mask)
        {
            UInt32 hostBits = ~mask;
            return (hostBits & (hostBits + 1)) == 0;
        }
    }
}
