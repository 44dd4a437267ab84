/*
 * Concrete dependency rules built on the DynamicValueRule comparison. DynamicValueDependencyRule
 * only fixes the dependency mode, using either the default leaf names or ones given by a derived
 * class. DynamicValueDependencyForAddressesRule reads interfaces as master and addresses as slave.
 * Its Validate override retrieves target values through a string presence filter before
 * CompareList, then reports each discrepancy against the target leaf.
 */
using System.Collections.Generic;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    internal class DynamicValueDependencyRule : DynamicValueRule
    {
        #region Constructors

        internal DynamicValueDependencyRule(XmlNode n)
            : base(n, RuleType.DynamicValueDependency, DynamicValueRuleType.DynamicValueDependency)
        { }

        /// <summary>
        /// Lets subclasses point master and slave at other sub-node names while keeping the
        /// dependency mode.
        /// </summary>
        internal DynamicValueDependencyRule(XmlNode n, string masterLeaf, string slaveLeaf, RuleType rType)
            : base(n, rType, DynamicValueRuleType.DynamicValueDependency, masterLeaf, slaveLeaf)
        { }

        #endregion Constructors
    }

    internal sealed class DynamicValueDependencyForAddressesRule : DynamicValueDependencyRule
    {
        #region Private defaults
        const string _slaveLeaf = "addressesLeaf";
        const string _masterLeaf = "interfacesLeaf";

        #endregion

        #region Constructors

        internal DynamicValueDependencyForAddressesRule(XmlNode n)
            : base(n, _masterLeaf, _slaveLeaf, RuleType.DynamicValueDependencyForAddresses)
        { }
        #endregion Constructors

        #region Rule Implementation

        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            List<DynamicValidationInfos> sourceValues = SVMUtility.RetrieveValues(doc, _source);
            // Target values pass the CheckStringPresence filter with "#" and two boolean
            // arguments, so only the values that filter keeps are compared. Source values are not
            // filtered.
            List<DynamicValidationInfos> targetValues = SVMUtility.RetrieveValues(doc, _target, SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence, new object[] { "#", true, false });

            List<DynamicValidationInfos> discrepancies = null;
            // For this class the mode is always dependency, since its constructor path passes
            // DynamicValueDependency. The conflict branch mirrors the base method.
            switch (dynamicValueRuleType)
            {
                case DynamicValueRuleType.DynamicValueConflict:
                    {
                        discrepancies = DynamicValidationInfos.CompareList(sourceValues, targetValues, false);
                        break;
                    }
                case DynamicValueRuleType.DynamicValueDependency:
                    {
                        discrepancies = DynamicValidationInfos.CompareList(sourceValues, targetValues, true);
                        break;
                    }
            }

            // Built from all source values, so every error message lists the full set of master
            // values as its third placeholder.
            string listSourceDesc = SVMUtility.GetListDescription(sourceValues);

            // There is no early return for empty lists here. An empty or null discrepancy list
            // simply yields an empty result.
            if (discrepancies != null)
            {
                foreach (DynamicValidationInfos info in discrepancies)
                {
                    string leaf = GetWrongLeaf(_target);

                    ValidityItem item = new ValidityItem();
                    item.Severity = GetSeverity();
                    string[] args = { info.Value, GetLeafDescription(htLeafDescription, leaf), listSourceDesc };
                    item.ItemValidityDescription = GetErrorMessage(args);
                    item.DataSource = GetWrongLeafDataSource(_target);
                    item.RelativeLeaf = GetWrongLeafLeaf(_target);
                    item.ItemId = info.Id;
                    item.Leaf = GetWrongLeaf(_target);
                    item.AbsolutePath = info.XPath;

                    projectValidity.Add(item);
                }
            }
            return projectValidity;
        }

        #endregion Rule Implementation
    }

}
