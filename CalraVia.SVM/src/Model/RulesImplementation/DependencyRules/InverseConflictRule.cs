/*
 * Inverse conflict rule check, which fails only when neither the master leaf nor the slave leaf is
 * found in the document.
 */
using System;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Parser;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    // <summary>
    // Inverse conflict rule
    // </summary>
    internal class InverseConflictRule : DependencyBaseRule
    {

        // <summary>
        // InverseConflict rule contructor
        // </summary>
        // <param name="n">The 'constraint...' XmlNode to parse</param>
        internal InverseConflictRule(XmlNode node) : base(node, RuleType.InverseConflict)
        {
        }

        protected override bool Check(XmlDocument doc, String slaveLeaf, String masterLeaf, out XmlNode errNode)
        {
            // errNode stays null in every branch, because both lookups write to the discarded
            // local n.
            errNode = null;
            XmlNode n;
            if (Rule.ExistLeaf(doc, masterLeaf, out n)) return true;
            // Reached only when the master is absent; a present slave then satisfies the rule.
            if (Rule.ExistLeaf(doc, slaveLeaf, out n)) return true;
            return false;
        }
    }
}
