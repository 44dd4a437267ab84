/*
 * Checks that every value found at one configured leaf of the project has exactly a configured
 * number of characters. The constructor reads the mandatory leaf and length children of the rule
 * node and fails on a missing child or a non-integer length. Validate adds one validity item for
 * each value whose length differs.
 */
using System;
using System.Collections;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.CustomRules
{
    // <summary>
    // Every BFA code that the leaf names must be exactly 'length' characters long.
    // Message arguments: {0} code, {1} leaf description, {2} expected length.
    // </summary>
    internal sealed class BFACodeLengthCheckRule : Rule
    {
        private readonly NodesIdentifier _leaf;
        private readonly int _length;

        internal BFACodeLengthCheckRule(XmlNode n) : base(n, RuleType.BFACodeLength)
        {
            XmlNode leaf = n.SelectSingleNode("leaf");
            XmlNode length = n.SelectSingleNode("length");
            if (leaf == null || length == null)
                throw new BTException(string.Format("Subnodes {0} and {1} mandatory for {2} rule", "leaf", "length", RuleType.BFACodeLength));
            // length must parse as an integer, for example "8"; text such as "eight" throws with a
            // localized message.
            if (!int.TryParse(length.InnerText, out _length))
                throw new BTException(string.Format(Localize.GetString("err.IntegerValueRequired"), "length"));
            _leaf = RuleParser.ParseNodeIdentifier(leaf);
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            foreach (DynamicValidationInfos info in SVMUtility.RetrieveValues(doc, _leaf))
            {
                // Only exact equality passes. For example, with length 8 the value "12345" yields
                // an item with arguments {"12345", leaf description, "8"}.
                if (info.Value.Length == _length)
                    continue;
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                item.ItemValidityDescription = GetErrorMessage(new[] { info.Value, GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()), _length.ToString() });
                item.DataSource = GetWrongLeafDataSource(_leaf);
                item.RelativeLeaf = GetWrongLeafLeaf(_leaf);
                item.ItemId = info.Id;
                item.Leaf = GetWrongLeaf(_leaf);
                item.AbsolutePath = info.XPath;
                projectValidity.Add(item);
            }
            return projectValidity;
        }
    }
}
