using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;
using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Model.DOM;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    
    // <summary>
    // base class for Numerosity rule
    // </summary>
    internal abstract class NumerousityRuleBase : Rule
    {
        // <summary>
        // The 'leaf' subnode name
        // </summary>
        private const String _leafTagName = "leaf";

        // <summary>
        // The 'count' subnode value
        // </summary>
        private const String _countTagName = "count";

        // <summary>
        // Fixed list of leaves
        // </summary>
        private const String _fixedLeavesTagName = "fixed_leaves";
        
        // <summary>
        // The 'value' atribute name
        // </summary>
        private const String _valueAttributeName = "value";

        // <summary>
        // the leaf definition
        // </summary>
        protected NodesIdentifier _leaf;
        
        // <summary>
        // The number of elements with same value to evaluate
        // </summary>
        protected int _count;


        // <summary>
        // map of couple <element name, value> that must not be considered in count
        // </summary>
        protected Dictionary<String, String> DictFixedLeaves = new Dictionary<string, string>();
        
        // <summary>
        // Numerousity rule contructor
        // </summary>
        // <param name="node">The 'numerousityRule...Type' XmlNode to parse</param>
        internal NumerousityRuleBase(XmlNode node, RuleType rtype): base(node, rtype)
        {
            try
            {
                // read info from xml
                XmlNode leafNode = node.SelectSingleNode(_leafTagName);
                if (leafNode == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", _leafTagName, rtype));
                }
                
                XmlNode countNode = node.SelectSingleNode(_countTagName);
                if (countNode == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", _countTagName, rtype));
                }               
                
                _leaf = RuleParser.ParseNodeIdentifier(leafNode);
                
                String tmpCount = countNode.InnerText;
                if (!int.TryParse(tmpCount, out _count))
                {
                    throw new BTException(string.Format(Localize.GetString("SVM.Messages.Numeric"), _countTagName, tmpCount));
                }

                // Acquire nodes to be excluded
                XmlNodeList nlOut = node.SelectNodes(String.Format("{0}/{1}",_fixedLeavesTagName, _leafTagName)); 
                if (nlOut != null && nlOut.Count > 0)
                {
                    XmlAttribute xa;
                    foreach (XmlNode xn in nlOut)
                    {
                        if(xn!= null && xn.Attributes != null)
                        {
                            xa = xn.Attributes[_valueAttributeName];
                            DictFixedLeaves.Add(xn.InnerXml, xa.Value);    
                        }
                        
                    }

                }
            }
            catch (Exception exc)
            {
                // if needed throw the exception to underlying level
                if (exc is BTException)
                    throw exc;

                throw new BTException(string.Format("Unable parsing rule {0}.{1}Node: {2}", rtype, Environment.NewLine, node.OuterXml), exc);
            }
        }

        // <summary>
        // Validate the numerousity rule
        // </summary>
        // <param name="doc">The wsd document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            throw new NotImplementedException();
        }
    }
}
