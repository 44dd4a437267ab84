using System;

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
    // OutOfRange rule
    // </summary>
    internal sealed class OutOfRangeRule : RangeRule
    {
        // <summary>
        // OutOfRange rule contructor
        // </summary>
        // <param name="n">The XmlNode to parse</param>
        internal OutOfRangeRule(XmlNode node) : base(node, RuleType.OutOfRange)
        {
        }
    }
    
    // <summary>
    // represent a range of double ints
    // </summary>
    internal class Range
    {
        // <summary>
        // The lower bound
        // </summary>
        private readonly double _lowerBound;

        // <summary>
        // The upper bound
        // </summary>
        private readonly double _upperBound;

        // <summary>
        // The lower bound addendum
        // </summary>
        private readonly double _lowerBoundAddendum;

        // <summary>
        // The upper bound addendum
        // </summary>
        private readonly double _upperBoundAddendum;

        private readonly RangeRuleType _type;

        // <summary>
        // Gets the lower bound calculated taking into account of the lower bound addendum
        // </summary>
        internal double RealLBound
        {
            get
            {
                return (_lowerBound + _lowerBoundAddendum);
            }
        }

        // <summary>
        // Gets the upper bound calculated taking into account of the upper bound addendum
        // </summary>
        internal double RealUBound
        {
            get
            {
                return (_upperBound + _upperBoundAddendum);
            }
        }

        internal Range(RangeRuleType t, double lb, double ub)
            : this(t, lb, ub, 0, 0)
        { }
        // <summary>
        // Range Constructor
        // </summary>
        // <param name="lb">The lower bound</param>
        // <param name="ub">The upper bound</param>
        internal Range(RangeRuleType t, double lb, double ub, double lba, double uba)
        {
            _type = t;
            _lowerBound = lb;
            _lowerBoundAddendum = lba;
            _upperBound = ub;
            _upperBoundAddendum = uba;
        }

        // <summary>
        // evaluates if the given value belongs to range
        // </summary>
        // <param name="val">the value to be evaluated</param>
        // <returns>
        //  true if the value belongs to range
        //  false otherwise
        // </returns>
        internal Boolean Evaluate(double val)
        {
            switch (_type)
            {
                case RangeRuleType.InRange:
                    {
                        if (val >= RealLBound && val <= RealUBound)
                        {
                            return true;
                        }
                    } break;
                case RangeRuleType.OutOfRange:
                    {
                        if (val < RealLBound || val > RealUBound)
                        {
                            return true;
                        }
                    } break;
            }
            return false;
        }
    }
}
