/*
 * Base for rules that relate a slave leaf to a master leaf in an XML document. The constructor
 * reads both identifiers from the rule's masterLeaf and slaveLeaf subnodes. Validate turns them
 * into DataSource/Leaf paths and hands them to the derived class's Check. When Check fails,
 * Validate builds one validity item, so each call returns at most one.
 */
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    internal abstract class DependencyBaseRule : Rule
    {
        protected NodesIdentifier _master;
			
		protected NodesIdentifier _slave;

        internal DependencyBaseRule(XmlNode node, RuleType ruleType)
            : base(node, ruleType)
        {
			_master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeaf"));
			_slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity pva = new ProjectValidity();
            // Both paths come from GetWrongLeaf: DataSource "rows" with Leaf "qty" gives
            // "rows/qty", and with no DataSource the bare Leaf is used.
            string leaf = _slave.GetWrongLeaf();
            string masterLeaf = _master.GetWrongLeaf();
            XmlNode notValidNode;
            if (!Check(doc, leaf, masterLeaf, out notValidNode))
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = this.GetSeverity();
                var args = new string[] { leaf, masterLeaf };
                vi.ItemValidityDescription = this.GetErrorMessage(args);
                vi.Leaf = GetWrongLeaf(_slave);
	            vi.DataSource = _slave.DataSource;
	            vi.RelativeLeaf = _slave.Leaf;
                // Check may report failure without a node, and the absolute path is then left
                // unset.
                if (notValidNode != null)
                {
                    vi.AbsolutePath = SVMUtility.FindXmlNodeFullXPath(notValidNode);
                }
				pva.Add(vi);
            }
            return pva;
        }

		protected abstract bool Check(XmlDocument doc, string slaveLeaf, string masterLeaf, out XmlNode errNode);
    }
}
