using System.Collections;
using System.Collections.Generic;
using System.Xml;
using calravia.common.SVM.src.utility;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    /// <summary>
    /// Base of the address overlap rules. Each idSource child of the rule names the addresses
    /// to gather: a leaf, or lowerBound/upperBound (with isSingle) leaves, and an optional baseAddress.
    /// Within one project no address may be taken twice.
    /// </summary>
    internal abstract class AddressOverlapRuleBase : Rule
    {
        protected readonly List<NodesIdentifierForAddressOverlap> _nodeIdentifierList = new List<NodesIdentifierForAddressOverlap>();

        internal AddressOverlapRuleBase(XmlNode node, RuleType ruleType, string codeBaseXPath) : base(node, ruleType)
        {
            foreach (XmlNode idSource in node.SelectNodes("idSource"))
            {
                NodesIdentifierForAddressOverlap nid = RuleParser.ParseNodesIdentifierForAddressOverlap(idSource, codeBaseXPath);
                if (nid != null)
                    _nodeIdentifierList.Add(nid);
            }
        }

        /// <summary>Message arguments: {0} address, {1} leaf description.</summary>
        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            var addresses = new List<AddressOverlapInfo>();
            _nodeIdentifierList.ForEach(nid => addresses.AddRange(nid.GetValues(doc)));

            ProjectValidity projectValidity = new ProjectValidity();
            foreach (AddressOverlapInfo overlap in SVMUtility.FindOverlaps(addresses))
            {
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                item.ItemValidityDescription = GetErrorMessage(new[] { overlap.Value, GetLeafDescription(htLeafDescription, overlap.NodeIdentifier.GetWrongLeaf()) });
                item.DataSource = GetWrongLeafDataSource(overlap.NodeIdentifier);
                item.RelativeLeaf = GetWrongLeafLeaf(overlap.NodeIdentifier);
                item.Leaf = GetWrongLeaf(overlap.NodeIdentifier);
                item.ItemId = overlap.Id;
                item.AbsolutePath = overlap.XPath;
                projectValidity.Add(item);
            }
            return projectValidity;
        }
    }
}
