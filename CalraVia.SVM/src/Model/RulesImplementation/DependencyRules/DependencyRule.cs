/*
 * Dependency rule check: if the master leaf is found in the document, the slave leaf must be found
 * too.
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
    // Dependency rule
    // </summary>
    internal class DependencyRule : DependencyBaseRule
    {

        // <summary>
        // Dependency rule contructor
        // </summary>
        // <param name="n">The 'constraint...' XmlNode to parse</param>
        internal DependencyRule(XmlNode node) : base(node, RuleType.Dependency)
        {
        }

        protected override bool Check(XmlDocument doc, String slaveLeaf, String masterLeaf, out XmlNode errNode)
        {
            // errNode takes the master lookup's output and no later branch changes it, so a
            // failure reports what the master lookup gave.
            if (!Rule.ExistLeaf(doc, masterLeaf, out errNode)) return true;
            XmlNode n;
            // Example: master present and slave absent returns false; any case with the master
            // absent returns true.
            if (Rule.ExistLeaf(doc, slaveLeaf, out n)) return true;
            return false;
        }
    }
}
