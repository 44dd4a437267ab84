using System.Xml;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    /// <summary>
    /// Base of the rules on the plant xml, whose items describe the projects of the plant.
    /// </summary>
    internal abstract class PlantRule : Rule
    {
        internal PlantRule(XmlNode node, RuleType ruleType) : base(node, ruleType)
        {
        }

        /// <summary>Message arguments: {0} value, {1} project name, {2} device type, {3} item id.</summary>
        internal string[] GetMessagePlaceHolders(XmlValueWithAdditionalInfos data)
        {
            return new[] { data.GetValue(), data.GetAdditionalValue("projectName"), data.GetAdditionalValue("deviceType"), data.GetAdditionalValue("id") };
        }
    }
}
