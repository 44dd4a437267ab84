/*
 * Base for rules that test every value found at one leaf against a fixed expected value. The
 * constructor parses the slaveLeaf identifier and the mandatory value subnode, and turns any parse
 * failure into a BTException. Validate fetches all values at the leaf and asks the derived Compare
 * about each one. It emits one validity item for each value that fails.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    internal abstract class CompareRuleBase : Rule
    {
        #region Private Fields

        private readonly ComparisonValue _compareValue;
        private readonly NodesIdentifier _leafValues;
        private List<DynamicValidationInfos> _leafValuesList;

        #endregion Private Fields

        #region Internal Constructors

        internal CompareRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            try
            {
                _leafValues = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
                // The inner try gives failures of the value subnode their own message. The outer
                // catch rethrows that BTException unchanged and wraps anything else.
                try
                {
                    _compareValue = RuleParser.ParseComparisonValueNode(node.SelectSingleNode("value"));
                }
                catch (Exception ex)
                {
                    throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule.", "value", rtype), ex);
                }
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                {
                    throw ex;
                }
                throw new BTException(string.Format(""), ex);
            }
        }

        #endregion Internal Constructors

        #region Internal Methods

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity pva = new ProjectValidity();
            // The retrieved list is kept in a field and replaced on every call, so the instance
            // holds the values of the last validated document.
            _leafValuesList = SVMUtility.RetrieveValues(doc, _leafValues);
            foreach (var info in _leafValuesList)
            {
                if (!Compare(info, _compareValue))
                {
                    ValidityItem vi = new ValidityItem();
                    vi.Severity = this.GetSeverity();
                    // Message arguments are, in order, the leaf's description, the expected value
                    // and the actual value found.
                    var args = new string[] { GetLeafDescription(htLeafDescription, _leafValues.GetWrongLeaf()), _compareValue.Value, info.Value };
                    vi.ItemValidityDescription = this.GetErrorMessage(args);
					vi.DataSource = GetWrongLeafDataSource(_leafValues);
                    vi.RelativeLeaf = GetWrongLeafLeaf(_leafValues);
                    vi.ItemId = info.Id;
                    vi.Leaf = GetWrongLeaf(_leafValues);
                    vi.AbsolutePath = info.XPath;
                    pva.Add(vi);
                }
            }
            return pva;
        }

		protected abstract bool Compare(DynamicValidationInfos info, ComparisonValue compareValue);

        #endregion Internal Methods
    }
}
