/*
 * Inverse dependency rule check: the slave leaf may be present only when the master leaf is
 * present too.
 */
using System;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.DependencyRules
{
    // <summary>
    // Inverse dependency rule
    // </summary>
    internal class InverseDependencyRule : DependencyBaseRule
    {

        // <summary>
        // InverseDependency rule contructor
        // </summary>
        // <param name="n">The 'constraint...' XmlNode to parse</param>
        internal InverseDependencyRule(XmlNode node) : base(node, RuleType.InverseDependency)
        {
        }

        protected override bool Check(XmlDocument doc, String slaveLeaf, String masterLeaf, out XmlNode errNode)
        {
            errNode = null;
            XmlNode n;
            // A present master satisfies the rule at once, and errNode stays null.
            if (Rule.ExistLeaf(doc, masterLeaf, out n)) return true;
            // With the master absent, errNode takes the slave lookup's output, and false comes
            // only when the slave is found.
            if (!Rule.ExistLeaf(doc, slaveLeaf, out errNode)) return true;
            return false;
        }
    }
}
