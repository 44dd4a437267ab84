/*
 * Checks that each slave address lies in the subnet defined by a master address and a mask read
 * from the same project. The constructor requires the masterLeaf, maskLeaf and slaveLeaf children.
 * Validate pairs each slave value with the master and mask of its item id, or with a single
 * project-wide value that has no id, and reports slaves outside that subnet.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation
{
    // <summary>
    // Every slave address (e.g. a gateway) must lie in the subnet that the master address and
    // the mask of the same item (or the single ones of the project) define.
    // Message arguments: {0} slave address, {1} slave leaf description, {2} master address, {3} mask.
    // </summary>
    internal class SubnetMaskCheckRule : Rule
    {
        private readonly NodesIdentifier _master;
        private readonly NodesIdentifier _mask;
        private readonly NodesIdentifier _slave;

        internal SubnetMaskCheckRule(XmlNode n) : base(n, RuleType.SubnetMaskCheck)
        {
            _master = RuleParser.ParseNodeIdentifier(GetMandatoryNode(n, "masterLeaf"));
            _mask = RuleParser.ParseNodeIdentifier(GetMandatoryNode(n, "maskLeaf"));
            _slave = RuleParser.ParseNodeIdentifier(GetMandatoryNode(n, "slaveLeaf"));
        }

        /// <summary>
        /// Throws a BTException that names the missing child, so a misconfigured rule fails when it
        /// is built, not during validation.
        /// </summary>
        private static XmlNode GetMandatoryNode(XmlNode n, string name)
        {
            XmlNode node = n.SelectSingleNode(name);
            if (node == null)
                throw new BTException(string.Format("Subnode {0} mandatory for {1} rule", name, RuleType.SubnetMaskCheck));
            return node;
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            List<DynamicValidationInfos> masters = SVMUtility.RetrieveValues(doc, _master);
            List<DynamicValidationInfos> masks = SVMUtility.RetrieveValues(doc, _mask);
            foreach (DynamicValidationInfos slave in SVMUtility.RetrieveValues(doc, _slave))
            {
                DynamicValidationInfos master = GetInfo(slave.Id, masters);
                DynamicValidationInfos mask = GetInfo(slave.Id, masks);
                UInt32 masterAddress, maskValue, slaveAddress;
                // A slave whose master or mask is missing or does not parse as IPv4 is skipped,
                // and no item is reported for it.
                if (master == null || mask == null
                    || !NetmaskRule.TryParseIPv4(master.Value, out masterAddress)
                    || !NetmaskRule.TryParseIPv4(mask.Value, out maskValue))
                    continue;
                if (NetmaskRule.TryParseIPv4(slave.Value, out slaveAddress) && (slaveAddress & maskValue) == (masterAddress & maskValue))
                    continue;
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                item.ItemValidityDescription = GetErrorMessage(new[] { slave.Value, GetLeafDescription(htLeafDescription, _slave.GetWrongLeaf()), master.Value, mask.Value });
                item.DataSource = GetWrongLeafDataSource(_slave);
                item.RelativeLeaf = GetWrongLeafLeaf(_slave);
                item.ItemId = slave.Id;
                item.Leaf = GetWrongLeaf(_slave);
                item.AbsolutePath = slave.XPath;
                projectValidity.Add(item);
            }
            return projectValidity;
        }

        /// <summary>
        /// A value with a matching item id is used first. Otherwise a lone value with a null id
        /// applies to every slave; with several unmatched values or none, the result is null.
        /// </summary>
        private static DynamicValidationInfos GetInfo(string id, List<DynamicValidationInfos> infos)
        {
            return DynamicValidationInfos.GetSingleValidationInfoById(id, infos)
                   ?? (infos.Count == 1 && infos[0].Id == null ? infos[0] : null);
        }
    }
}
