/*
 * Base for rules that require something of a slave leaf only when a master leaf holds a given
 * value. The constructor demands the masterLeaf, slaveLeaf and masterLeafValue subnodes and raises
 * a BTException naming the first one missing. Validate collects the master's values. If at least
 * one matches the comparison value, it calls the derived Check once with the slave's XPath, and a
 * failing Check yields a single validity item.
 */
using System;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    internal abstract class ExistOnValueBaseRule : Rule
    {
        #region Private Fields

        private readonly NodesIdentifier _slave;
        private readonly NodesIdentifier _master;
        private readonly ComparisonValue _comparisonValue;

        #endregion Private Fields

        #region Internal Constructors

        internal ExistOnValueBaseRule(XmlNode n, RuleType rtype)
            : base(n, rtype)
        {
            
            try
            {
                var masterLeaf = n.SelectSingleNode("masterLeaf");
                if (masterLeaf == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", "masterLeaf", rtype));
                }

                _master = RuleParser.ParseNodeIdentifier(masterLeaf);

                var slaveLeaf = n.SelectSingleNode("slaveLeaf");
                if (slaveLeaf == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", "slaveLeaf", rtype));
                }

                _slave = RuleParser.ParseNodeIdentifier(slaveLeaf);

                var compareValue = n.SelectSingleNode("masterLeafValue");
                if (compareValue == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", "masterLeafValue", rtype));
                }

                _comparisonValue = RuleParser.ParseComparisonValueNode(compareValue);
            }
            catch(Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(string.Format("Unable parsing {0} rule", rtype));
            }
        }

        #endregion Internal Constructors

        #region Internal Methods

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity pva = new ProjectValidity();
            	
            var masterInfo = SVMUtility.RetrieveValues(doc, _master);
			var q = from info in masterInfo
					where _comparisonValue.CompareValue(info.Value)
					select info;
			// The slave is checked once for the whole document, not once per matching master. When
			// no master value matches, the rule yields nothing.
			if (q.Count() > 0)
			{
				XmlNode n;
				if (!Check(doc, _slave.GetLeafXPath(), out n))
				{
					ValidityItem vi = new ValidityItem();
		            // The path is chosen in this order: WrongLeaf when set, else the node Check
		            // returned, else the XPath of the first matching master. That master exists
		            // because the count above was positive.
		            if (WrongLeaf != null)
		            {
		                vi.AbsolutePath = WrongLeaf.GetWrongLeaf();
		            }
		            else
		            {
		                vi.AbsolutePath = n == null ? q.FirstOrDefault().XPath : SVMUtility.FindXmlNodeFullXPath(n);
		            }
					vi.Severity = this.GetSeverity();
					// Message arguments are the slave XPath, the master XPath and the expected
					// master value.
					var args = new[] { _slave.GetLeafXPath(), _master.GetLeafXPath(), _comparisonValue.Value };
					vi.ItemValidityDescription = this.GetErrorMessage(args);
					vi.Leaf = GetWrongLeaf(_slave);
					pva.Add(vi);
				}
			}
            return pva;
        }

        protected abstract bool Check(XmlDocument doc, string xPath, out XmlNode node);

        #endregion Internal Methods
    }
}
