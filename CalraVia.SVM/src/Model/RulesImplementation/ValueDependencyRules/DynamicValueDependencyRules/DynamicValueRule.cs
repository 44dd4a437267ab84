/*
 * Base for rules that compare values read from two places in one project document. The constructor
 * requires a master and a slave sub-node and parses each into a NodesIdentifier. When a parsed
 * identifier has no exceptions, it takes them from an optional dedicated exception sub-node.
 * Validate retrieves both value lists, lets DynamicValidationInfos.CompareList find discrepancies
 * in conflict or dependency mode, and turns each one into an error item placed on the slave leaf.
 * Derived classes reuse the fields and either keep this Validate or replace the retrieval and
 * comparison.
 */
using System;
using System.Collections;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections.Generic;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules
{
    internal class DynamicValueRule : Rule
    {
        #region defaults

        protected const string defaultMasterLeaf = "masterLeaf";
        protected const string defaultSlaveLeaf = "slaveLeaf"; 

        #endregion

        #region Members

        private const string _masterLeafException = "masterLeafException";

        private const string _slaveLeafException = "slaveLeafException";

        /// <summary>
        /// Selects the CompareList mode in Validate: conflict passes false and dependency passes
        /// true.
        /// </summary>
        protected DynamicValueRuleType dynamicValueRuleType;

        /// <summary>
        /// Master identifier. Its values feed the comparison and the list description quoted in
        /// every message.
        /// </summary>
        protected NodesIdentifier _source;

        /// <summary>
        /// Slave identifier. Every reported item points at its leaf and data source and at the
        /// XPath of the offending value.
        /// </summary>
        protected NodesIdentifier _target;

        #endregion Members

        #region Constructors

        /// <summary>
        /// The leaf names default to masterLeaf and slaveLeaf through the shorter constructor;
        /// derived classes can pass their own.
        /// </summary>
        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType, string masterLeaf, string slaveLeaf)
            : base(n, rtype)
        {
            try
            {
                dynamicValueRuleType = dynRuleType;

                XmlNode sourceNode = n.SelectSingleNode(masterLeaf);
                XmlNode targetNode = n.SelectSingleNode(slaveLeaf);

                if (sourceNode == null)
                {
                    throw new BTException(string.Format("Subnode {0} is mandatory for rule {1}", masterLeaf, rtype));
                }

                if (targetNode == null)
                {
                    throw new BTException(string.Format("Subnode {0} is mandatory for rule {1}", slaveLeaf, rtype));
                }

                _source = RuleParser.ParseNodeIdentifier(sourceNode);
                _target = RuleParser.ParseNodeIdentifier(targetNode);

                // Check specific exceptions nodes
                if (_source.Exceptions == null)
                {
                    // Exceptions defined in the leaf itself take precedence. This optional
                    // dedicated sub-node is read only when the parsed identifier has none.
                    XmlNode sourceExceptionNode = n.SelectSingleNode(_masterLeafException);

                    if (sourceExceptionNode != null)
                    {
                        _source.Exceptions = RuleParser.ParseExceptionNode(sourceExceptionNode);
                    }
                }

                // Check specific exceptions nodes
                if (_target.Exceptions == null)
                {
                    XmlNode targetExceptionNode = n.SelectSingleNode(_slaveLeafException);

                    if (targetExceptionNode != null)
                    {
                        _target.Exceptions = RuleParser.ParseExceptionNode(targetExceptionNode);
                    }
                }
            }
            catch (Exception ex)
            {
                // A BTException from the presence checks passes through. Any other failure becomes
                // a BTException naming the rule.
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(string.Format("Unable parsing {0} rule", rtype));
            }
        }

        internal DynamicValueRule(XmlNode n, RuleType rtype, DynamicValueRuleType dynRuleType) :
            this(n, rtype, dynRuleType, defaultMasterLeaf, defaultSlaveLeaf)
        { }

        #endregion Constructors

        #region Rule Implementation

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            List<DynamicValidationInfos> sourceValues = SVMUtility.RetrieveValues(doc, _source);
            List<DynamicValidationInfos> targetValues = SVMUtility.RetrieveValues(doc, _target);

            // With nothing on either side there is nothing to compare, so an empty result is
            // returned before CompareList.
            if (sourceValues.Count == 0 && targetValues.Count == 0)
            {
                return new ProjectValidity();
            }

            List<DynamicValidationInfos> discrepancies = null;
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

            // discrepancies stays null when dynamicValueRuleType matches neither case. Both null
            // and empty mean the document passes.
            if (discrepancies == null || discrepancies.Count == 0)
            {
                return new ProjectValidity();
            }

            string listSourceDesc = SVMUtility.GetListDescription(sourceValues);
            ProjectValidity projectValidity = new ProjectValidity();

            foreach (DynamicValidationInfos info in discrepancies)
            {
                string leaf = GetWrongLeaf(_target);

                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                // The placeholders are, in order: the offending slave value, the slave leaf
                // description from htLeafDescription, and the description of all master values.
                string[] args = { info.Value, GetLeafDescription(htLeafDescription, leaf), listSourceDesc };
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

}
