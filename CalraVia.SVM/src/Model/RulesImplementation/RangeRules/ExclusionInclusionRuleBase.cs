using System;
using System.Text;

using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;


namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    // <summary>
    // Base class for Exclusion and Inclusion rules
    // </summary>
    internal class ExclusionInclusionRuleBase : RangeRuleBase
    {
        // <summary>
        // The 'leaf' tag
        // </summary>
        private const String _leafTagName = "leaf";

        // <summary>
        // the lower bound
        // </summary>
        private readonly UInt64 _lowerBound;

        // <summary>
        // The upper bound
        // </summary>
        private readonly UInt64 _upperBound;

        // <summary>
        // ExclusionInclusion rule contructor
        // </summary>
        // <param name="node">The 'exclusionOrInclusionRuleType' XmlNode to parse</param>
        internal ExclusionInclusionRuleBase(XmlNode n, RuleType rtype) : base(n, rtype)
        {
            try
            {
                XmlNode lbNode = n.SelectSingleNode("lower");
                if (lbNode == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule","lower", rtype));
                }
                
                XmlNode ubNode = n.SelectSingleNode("upper");
                if (ubNode == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule","upper", rtype));
                }                

                if (!UInt64.TryParse(lbNode.InnerText, out _lowerBound))
                {
                    throw new BTException(string.Format(Localize.GetString("err.IntegerValueRequired"), "lower"));
                }

                if (!UInt64.TryParse(ubNode.InnerText, out _upperBound))
                {
                    throw new BTException(string.Format(Localize.GetString("err.IntegerValueRequired"), "upper"));
                }

                if (_upperBound < _lowerBound)
                {
                    throw new BTException(string.Format(Localize.GetString("err.LowerBoundVsUpperBound"), _lowerBound, _upperBound));
                }

                XmlNode leafNode = n.SelectSingleNode(_leafTagName);
                if (leafNode == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule",_leafTagName, rtype));
                }
                
                _leafValues = RuleParser.ParseNodeIdentifier(leafNode);
            }
            catch(Exception exc)
            {
                if (exc is BTException)
                    throw exc;
                throw new BTException(string.Format("Unable parsing {0} rule.",rtype), exc);
            }
        }

        // <summary>
        // Creates a Range object according to the type of rule
        // </summary>
        // <param name="info">Dynamic infos containing Id, Value, XPath of leaf.</param>
        // <returns>The Range object created according to the type of rule</returns>
        protected override Range CreateRange(DynamicValidationInfos info)
        {
            return new Range(_rangeRuleType, _lowerBound, _upperBound);
        }

        // <summary>
        // Read the different directives leaves values lists
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
             base.ReadBoundValues(doc);   
        }
    }

    // <summary>
    // Exclusion rules
    // </summary>
    internal sealed class ExclusionRule : ExclusionInclusionRuleBase
    {
        // <summary>
        // ExclusionRule rule contructor
        // </summary>
        // <param name="n">The 'exclusionRuleType' XmlNode to parse</param>
        internal ExclusionRule(XmlNode n): base(n, RuleType.Exclusion)
        {            
        }
    }
}
