using System;
using System.Xml;

using CalraVia.Core.Exceptions;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    // <summary>
    // base class for Numerosity rule with a parameter
    // </summary>
    internal class StaticNumerousityWithValueRuleBase : StaticNumerousityRuleBase
    {
        // <summary>
        // The 'value' child element name
        // </summary>
        private const String _valueConst = "value";

        // <summary>
        // The leaf value to be checked
        // </summary>
        private readonly ComparisonValue _comparisonValue;

        // <summary>
        // number of occurrencies found
        // </summary>
        private Int32 _numberOfOccurrencies;

        // <summary>
        // Constructor parse XmlNode to retrieve value parameter
        // </summary>
        // <param name="n">The XmlNode to be parsed</param>
        // <param name="rtype">specific rule type to be built</param>
        internal StaticNumerousityWithValueRuleBase(XmlNode node, RuleType rtype) : base(node, rtype)
        {
            try
            {
                _comparisonValue = RuleParser.ParseComparisonValueNode(node.SelectSingleNode(_valueConst));
            }
            catch (NullReferenceException nre)
            {
                throw new BTException(string.Format("The attribute {0} is mandatory for rule {1}",_valueConst, rtype), nre);
            }
            catch(Exception exc)
            {
                if (exc is BTException)
                    throw exc;
                throw new BTException(string.Format("Unable parsing {0} rule",rtype), exc);
            }
        }

        // <summary>
        // Check numerosity
        // </summary>
        // <param name="count">The number expected</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>
        //  true if numerosity check is successful, false otherwise
        // </returns>
        protected override bool Check(Int32 count, XmlNodeList nl)
        {
            _numberOfOccurrencies = 0;
            
            foreach (XmlNode n in nl)
		    {
                if(_comparisonValue.CompareValue(n.InnerXml))
                    _numberOfOccurrencies++;
            }

            return Check(count, _numberOfOccurrencies);
        }

        protected virtual bool Check(Int32 count, Int32 actualCount)
        {
            throw new NotImplementedException();
        }

        // <summary>
        // Gets the array of parameter to pass to the constructor of 'LeafAbsence'
        // </summary>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>The array of parameter to pass to the constructor</returns>
        protected override string[] GetErrorMessageParams(System.Collections.Hashtable htLeafDescription, XmlNodeList nl)
        {
            return new String[]{Rule.GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()), _count.ToString(), _numberOfOccurrencies.ToString(), _comparisonValue.Value};
        }
    }
}
