using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    // <summary>
    // Inclusion rule
    // </summary>
    internal sealed class InclusionRule : ExclusionInclusionRuleBase
    {
        // <summary>
        // InclusionRule rule contructor
        // </summary>
        // <param name="node">The 'inclusionRuleType' XmlNode to parse</param>
        internal InclusionRule(XmlNode n) : base(n, RuleType.Inclusion)
        {
        }
    }
}
