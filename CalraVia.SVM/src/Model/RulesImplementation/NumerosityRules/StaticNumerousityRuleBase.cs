using System;
using System.Xml;

using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    // <summary>
    // base class for Static Numerosity rule
    // </summary>
    internal class StaticNumerousityRuleBase : NumerousityRuleBase
    {

        // <summary>
        // Static numerousity rule contructor
        // </summary>
        // <param name="node">The 'numerousityRule...Type' XmlNode to parse</param>
        internal StaticNumerousityRuleBase(XmlNode node, RuleType rtype): base(node, rtype)
        {
        }


        // <summary>
        // Check numerosity
        // </summary>
        // <param name="count">The number expected</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>
        //  true if numerosity check is successful, false otherwise
        // </returns>
        protected virtual bool Check(Int32 count, XmlNodeList nl)
        {
            throw new NotImplementedException();
        }
        
        // <summary>
        // Validate the numerosity rule
        // </summary>
        // <param name="doc">The xml document to be validated</param>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <returns>A collection of violations for current rule </returns>
        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity result = new ProjectValidity();
            
            // only the items whose fixed leaves hold their values are counted
            String itemXPath = _leaf.GetItemLeaf();
            foreach (var fixedLeaf in DictFixedLeaves)
                itemXPath += String.Format("[{0}='{1}']", fixedLeaf.Key, fixedLeaf.Value);
            XmlNodeList nl = doc.SelectNodes(String.IsNullOrEmpty(_leaf.DataSource) ? itemXPath : itemXPath + "/" + _leaf.Leaf);

            // check logic
            if (!Check(_count, nl))
            {
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                item.AbsolutePath = GetWrongLeaf(_leaf);
                String[] parameters = GetErrorMessageParams(htLeafDescription, nl);
                item.ItemValidityDescription = GetErrorMessage(parameters);
                item.Leaf = GetWrongLeaf(_leaf);
                result.Add(item);
            }
            return result;
        }

        // <summary>
        // Gets the array of parameter to pass to the constructor of 'LeafAbsence'
        // </summary>
        // <param name="htRuleList">The hashtable containing the leaves description</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>The array of parameter to pass to the constructor</returns>
        protected virtual string[] GetErrorMessageParams(System.Collections.Hashtable htLeafDescription, XmlNodeList nl)
        {
            return new String[]{Rule.GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()), _count.ToString(), nl.Count.ToString()};
        }
    }

    // <summary>
    // Maxmum rule
    // </summary>
    internal class MaximumRule : StaticNumerousityRuleBase
    {
        // <summary>
        // Maximum rule contructor
        // </summary>
        // <param name="n">The 'maximumRuleType' XmlNode to parse</param>
        internal MaximumRule(XmlNode n) : base(n, RuleType.Maximum)
        {
        }

        // <summary>
        // Check maximum numerosity
        // </summary>
        // <param name="count">The number of element expected</param>
        // <param name="nl">The nodelist to be checked</param>
        // <returns>
        //  true if maximum logic is respected, false otherwise
        // </returns>
        protected override bool Check(Int32 count, XmlNodeList nl)
        {
            Int32 currentCount = (nl == null) ? 0 : nl.Count;
            return currentCount <= count;
        }        
    }
}
