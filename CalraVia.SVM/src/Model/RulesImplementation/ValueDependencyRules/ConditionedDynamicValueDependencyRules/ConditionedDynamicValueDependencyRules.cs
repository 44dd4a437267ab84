/*
 * Compares a master value and a slave value per item id, limited to the items selected by a
 * control node. ConditionedDynamicValueRule adds the control leaf to the master and slave
 * identifiers parsed by DynamicValueRule and replaces the comparison. For every source entry that
 * has a target entry with the same id, the conflict variant reports equal values and the
 * dependency variant reports differing ones. Each report points at the target leaf and quotes the
 * matching source value. The two sealed subclasses only fix the rule type and comparison kind, and
 * the dependency one can also take custom leaf names.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Linq;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules
{
    internal class ConditionedDynamicValueRule : DynamicValueRule
    {
        #region defaults
        
        protected const string defaultControlLeaf = "controlLeaf";
        
        #endregion

        #region Members

        /// <summary>
        /// Parsed from the control leaf. Validate passes it to RetrieveItemsToEvaluate to get the
        /// ids that both value lists are restricted to.
        /// </summary>
        protected ControlNode _controlNode;

        #endregion

        #region Constructors

        internal ConditionedDynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType, string masterLeaf, string slaveLeaf, string controlLeaf)
            : base(n, rtype, dynRuleType, masterLeaf, slaveLeaf)
        {
            try
            {
                // Presence is checked first, so a missing control leaf gives a message naming the
                // sub-node rather than a parser error.
                XmlNode id = n.SelectSingleNode(controlLeaf);
                if (id == null)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", controlLeaf, rtype));
                }

                _controlNode = RuleParser.ParseControlNode(n.SelectSingleNode(controlLeaf));
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(string.Format("Unable parsing {0} rule", rtype), ex);
            }
        }

        internal ConditionedDynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType) :
            this(n, rtype, dynRuleType, defaultMasterLeaf, defaultSlaveLeaf, defaultControlLeaf)
        { }

        #endregion Constructors

        #region Rule Implementation

        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            // The same id list is applied to both source and target retrieval, so items outside
            // the control selection are never compared.
            List<string> idsToEvaluate = SVMUtility.RetrieveItemsToEvaluate(doc, _controlNode);
            List<DynamicValidationInfos> sourceList = SVMUtility.RetrieveValuesConditioned(doc, _source, idsToEvaluate);
            List<DynamicValidationInfos> targetList = SVMUtility.RetrieveValuesConditioned(doc, _target, idsToEvaluate);

            List<DynamicValidationInfos> discrepancies = new List<DynamicValidationInfos>();

            foreach (DynamicValidationInfos sdvi in sourceList)
            {
                // Only the first target with the same id is used. A source entry with no target
                // counterpart is skipped and not reported.
                var tgtDvi = targetList.FirstOrDefault(d => d.Id == sdvi.Id);
                if (tgtDvi == null)
                    continue;
                // For example, source 5 against target 5 on id A is reported only by the conflict
                // variant. Source 5 against target 7 is reported only by the dependency variant.
                switch (dynamicValueRuleType)
                {
                    case DynamicValueRuleType.DynamicValueConflict:
                        if (tgtDvi.Value == sdvi.Value)
                            discrepancies.Add(new DynamicValidationInfos(tgtDvi.Id, tgtDvi.Value, tgtDvi.XPath));
                        break;
                    case DynamicValueRuleType.DynamicValueDependency:
                        if (tgtDvi.Value != sdvi.Value)
                            discrepancies.Add(new DynamicValidationInfos(tgtDvi.Id, tgtDvi.Value, tgtDvi.XPath));
                        break;
                }
            }

            foreach (DynamicValidationInfos info in discrepancies)
            {
                string leaf = GetWrongLeaf(_target);

                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                // info.Id always comes from a source entry with that id, so FirstOrDefault finds
                // one here. The first source with that id supplies the third placeholder.
                string[] args = { info.Value, GetLeafDescription(htLeafDescription, leaf), sourceList.FirstOrDefault(d => d.Id == info.Id).Value };
                item.ItemValidityDescription = GetErrorMessage(args);
                item.DataSource = GetWrongLeafDataSource(_target);
                item.RelativeLeaf = GetWrongLeafLeaf(_target);
                item.ItemId = info.Id;
                item.Leaf = GetWrongLeaf(_target);
                item.AbsolutePath = info.XPath;

                projectValidity.Add(item);
            }

            return projectValidity;
        }

        #endregion Rule Implementation
    }

    internal sealed class ConditionedDynamicValueConflictRule : ConditionedDynamicValueRule
    {
        #region Constructors

        internal ConditionedDynamicValueConflictRule(XmlNode n)
            : base(n, RuleType.ConditionedDynamicValueConflict, DynamicValueRuleType.DynamicValueConflict)
        { }
        #endregion Constructors
    }

    internal sealed class ConditionedDynamicValueDependencyRule : ConditionedDynamicValueRule
    {
        #region Constructors

        internal ConditionedDynamicValueDependencyRule(XmlNode n)
            : base(n, RuleType.ConditionedDynamicValueDependency, DynamicValueRuleType.DynamicValueDependency)
        { }

        /// <summary>
        /// Lets a derived rule read master, slave and control values from sub-nodes with other
        /// names and report under its own rule type.
        /// </summary>
        internal ConditionedDynamicValueDependencyRule(XmlNode n, string masterLeaf, string slaveLeaf, string controlLeaf, RuleType rType)
            : base(n, rType, DynamicValueRuleType.DynamicValueDependency, masterLeaf, slaveLeaf, controlLeaf)
        { }

        #endregion Constructors
    }
}
