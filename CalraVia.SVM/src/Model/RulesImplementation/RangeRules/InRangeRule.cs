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
    // InRange rule
    // </summary>
    internal sealed class InRangeRule : RangeRule
    {
        // <summary>
        // InRangeRule rule contructor
        // </summary>
        // <param name="node">The 'constraint...' XmlNode to parse</param>
        internal InRangeRule(XmlNode node) : base(node, RuleType.InRange)
        {
        }
    }
}
