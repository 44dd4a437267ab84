using System;
using System.Collections.Generic;
using System.Text;

using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    // <summary>
    // base for Range rules
    // </summary>
    internal class RangeRuleBase : Rule
    {
        // <summary>
        // range rule type
        // </summary>
        protected RangeRuleType _rangeRuleType;

        // <summary>
        // list of values to be validated
        // </summary>
        protected List<DynamicValidationInfos> _leafValuesList;

        // <summary>
        // leaf values identifier
        // </summary>
        protected NodesIdentifier _leafValues;

        // <summary>
        // RangeRule rule contructor
        // </summary>
        // <param name="n">The 'Range rule...' XmlNode to parse</param>
        internal RangeRuleBase(XmlNode n, RuleType rtype) : base(n, rtype)
        {
            switch (rtype)
            {
                case RuleType.Exclusion:
                case RuleType.OutOfRange:
                case RuleType.ComplexOutOfRange:
                    _rangeRuleType = RangeRuleType.OutOfRange;
                    break;
                case RuleType.Inclusion:
                case RuleType.InRange:
                case RuleType.ComplexInRange:
                    _rangeRuleType = RangeRuleType.InRange;
                    break;
            }
        }

        // <summary>
        // Validate the RangeRule rule
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {            
            ProjectValidity result = new ProjectValidity();

            ReadBoundValues(doc);

            foreach (DynamicValidationInfos info in _leafValuesList)
            {
                Range range = CreateRange(info);
                Double valueAsNumeric;
                Boolean isNumeric = Double.TryParse(info.Value, out valueAsNumeric);
                Boolean isValidRange = false;
                
                if (isNumeric)
                {
                    isValidRange = range.Evaluate(valueAsNumeric);
                }

                if (!isNumeric || !(isValidRange))
                {
                    ValidityItem item = new ValidityItem();
                    item.Severity = GetSeverity();
                    String[] parameters = GetErrorMessageArgs(info.Value, htLeafDescription, range.RealLBound.ToString(), range.RealUBound.ToString());
                    item.ItemValidityDescription = GetErrorMessage(parameters);
                    item.DataSource = GetWrongLeafDataSource(_leafValues);
                    item.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    item.ItemId = info.Id;
                    item.Leaf = GetWrongLeaf(_leafValues);
                    item.AbsolutePath = info.XPath;
                    result.Add(item);
                }
            }

            return result;
        }

        // <summary>
        // Creates a Range object according to the type of rule
        // </summary>
        // <param name="info">Dynamic infos containing Id, Value, XPath of leaf.</param>
        // <returns>The Range object created according to the type of rule</returns>
        protected virtual Range CreateRange(DynamicValidationInfos info)
        {
            throw new NotImplementedException();
        }

        // <summary>
        // Read the different directives leaves values lists
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        protected virtual void ReadBoundValues(XmlDocument doc)
        {
            _leafValuesList = SVMUtility.RetrieveValues(doc, _leafValues);
        }

        // <summary>
        // Gets the array of parameter to set to the constructor of 'ConstraintViolation'
        // </summary>
        // <param name="actualValue">The actual analyzed value</param>
        // <param name="ht">The hashtable containing the leaves description</param>
        // <param name="lb">The lower bound of allowed range</param>
        // <param name="ub">The upper bound of allowed range</param>
        // <returns>The array of parameter to set to the constructor</returns>
        protected virtual String[] GetErrorMessageArgs(String actualValue, System.Collections.Hashtable htLeafDescriptions, String lb, String ub)
        {
            return new String[]{actualValue, Rule.GetLeafDescription(htLeafDescriptions, _leafValues.GetWrongLeaf()), lb, ub};
        }
    }
    
    // <summary>
    // base for Range rules
    // </summary>
    internal class RangeRule : RangeRuleBase
    {
        // <summary>
        // Lower bound identifier
        // </summary>
        protected NodesIdentifier _lowerBoudLeaf;
        
        // <summary>
        // Upper bound identifier
        // </summary>
        protected NodesIdentifier _upperBoudLeaf;

        // <summary>
        // list of lower bounds
        // </summary>
        protected List<DynamicValidationInfos> _lowerBounds;

        // <summary>
        // list of upper bounds
        // </summary>
        protected List<DynamicValidationInfos> _upperBounds;

        // <summary>
        // RangeRule rule contructor
        // </summary>
        // <param name="n">The 'Range rule...' XmlNode to parse</param>
        internal RangeRule(XmlNode node, RuleType rtype): base(node, rtype)
        {            
            _lowerBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafLowerBound"));
            _upperBoudLeaf = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafUpperBound"));
            _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
        }

        // <summary>
        // Validate the RangeRule rule
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {            
            ProjectValidity result = new ProjectValidity();

            ReadBoundValues(doc);

            foreach (DynamicValidationInfos info in _leafValuesList)
            {
                Range range = CreateRange(info.Id);
                UInt64 valueAsNumeric;
                if (!UInt64.TryParse(info.Value, out valueAsNumeric))
                {
                    throw new BTException(string.Format(Localize.GetString("SVM.Messages.Numeric"), Rule.GetLeafDescription(htLeafDescription, _leafValues.GetWrongLeaf()), info.Value));
                }

                if (!range.Evaluate(valueAsNumeric))
                {
                    ValidityItem item = new ValidityItem();                    
                    item.Severity = GetSeverity();
                    String[] parameters = GetErrorMessageArgs(info.Value, htLeafDescription, range.RealLBound.ToString(), range.RealUBound.ToString());
                    item.ItemValidityDescription = GetErrorMessage(parameters);
                    item.AbsolutePath = info.XPath;
                    item.DataSource = GetWrongLeafDataSource(_leafValues);
                    item.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    item.ItemId = info.Id;
                    item.Leaf = GetWrongLeaf(_leafValues);
                    result.Add(item);
                }
            }

            return result;
        }

        // <summary>
        // Creates a Range object according to the type of rule
        // </summary>
        // <param name="id">The identificator of relative lower and upper bound value.</param>
        // <returns>The Range object created according to the type of rule</returns>
        protected virtual Range CreateRange(String id)
        {
            UInt64 lowerBound = GetBound(id, _lowerBounds);
            UInt64 upperBound = GetBound(id, _upperBounds);
            return new Range(_rangeRuleType, lowerBound, upperBound);
        }               
        
        // <summary>
        // Read the different directives leaves values lists
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        protected virtual void ReadBoundValues(XmlDocument doc)
        {
            _lowerBounds = SVMUtility.RetrieveValues(doc, _lowerBoudLeaf);            
            _upperBounds = SVMUtility.RetrieveValues(doc, _upperBoudLeaf);
            base.ReadBoundValues(doc);
        }
    }

    // <summary>
    // base for complex range rules
    // </summary>
    internal class ComplexRangeRule : RangeRule
    {
        // <summary>
        // Lower bound addendum identifier
        // </summary>
        private readonly NodesIdentifier _lowerBoudLeafAddendum;
        
        // <summary>
        // Upper bound addendum identifier
        // </summary>
        private readonly NodesIdentifier _upperBoudLeafAddendum;

        // <summary>
        // list of lower bounds addendum
        // </summary>
        private List<DynamicValidationInfos> _lowerBoundAdds;

        // <summary>
        // list of upper bounds addendum
        // </summary>
        private List<DynamicValidationInfos> _upperBoundAdds;

        // <summary>
        // RangeRule rule contructor
        // </summary>
        // <param name="n">The 'Range rule...' XmlNode to parse</param>
        internal ComplexRangeRule(XmlNode node, RuleType rtype): base(node, rtype)
        {
            _lowerBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafLowerBoundAddendum"));
            _upperBoudLeafAddendum = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeafUpperBoundAddendum"));
        }

        // <summary>
        // Creates a Range object according to the type of rule
        // </summary>
        // <param name="info">Dynamic infos containing Id, Value, XPath of leaf.</param>
        // <returns>The Range object created according to the type of rule</returns>
        protected override Range CreateRange(DynamicValidationInfos info)
        {
            return CreateRange(info.Id);
        }

        // <summary>
        // Creates a Range object according to the type of rule
        // </summary>
        // <param name="id">The identificator of relative lower and upper bound value.</param>
        // <returns>The Range object created according to the type of rule</returns>
        protected override Range CreateRange(String id)
        {
            UInt64 lowerBound = GetBound(id, _lowerBounds);
            UInt64 upperBound = GetBound(id, _upperBounds);
            UInt64 lowerBoundAdd = 0;
            UInt64 upperBoundAdd = 0;
            try
            {
                lowerBoundAdd = GetBound(id, _lowerBoundAdds);
            }
            catch (Exception exc)
            {
                throw new BTException("", "Unable to retrieve the Lower Bound Addendum", exc);
            }
            try
            {
                upperBoundAdd = GetBound(id, _upperBoundAdds);
            }
            catch (Exception exc)
            {
                throw new BTException("", "Unable to retrieve the Upper Bound Addendum", exc);
            }
            

            return new Range(_rangeRuleType, lowerBound, upperBound, lowerBoundAdd, upperBoundAdd);            
        }        
        
        // <summary>
        // Read the different directives leaves values lists
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        protected override void ReadBoundValues(XmlDocument doc)
        {
            base.ReadBoundValues(doc);
            _lowerBoundAdds = SVMUtility.RetrieveValues(doc, _lowerBoudLeafAddendum);           
            _upperBoundAdds = SVMUtility.RetrieveValues(doc, _upperBoudLeafAddendum);            
        }
    }

    // <summary>
    // complex inrange rules
    // </summary>
    internal sealed class ComplexInRangeRule : ComplexRangeRule
    {
        // <summary>
        // ComplexInRangeRule rule contructor
        // </summary>
        // <param name="n">The 'complexIprojectoutofrangeRuleType' XmlNode to parse</param>
        internal ComplexInRangeRule(XmlNode n): base(n, RuleType.ComplexInRange)
        {            
        }
   }

    // <summary>
    // complex outofrange rules
    // </summary>
    internal sealed class ComplexOutOfRangeRule : ComplexRangeRule
    {
        // <summary>
        // ComplexOutOfRangeRule rule contructor
        // </summary>
        // <param name="n">"The 'complexOprojectoutofrangeRuleType' XmlNode to parse"</param>
        internal ComplexOutOfRangeRule(XmlNode n): base(n, RuleType.ComplexOutOfRange)
        {
        }
    }
}
