using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    /// <summary>
    /// Addresses overlap inside one project.
    /// </summary>
    internal sealed class AddressOverlapRule : AddressOverlapRuleBase
    {
        internal AddressOverlapRule(XmlNode node)
            : base(node, RuleType.AddressesOverlap, string.Empty)
        {
        }
    }
}
