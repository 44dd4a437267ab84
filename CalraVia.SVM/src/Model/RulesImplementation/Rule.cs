using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Base of every rule. Besides its name the rule node may carry the attributes
    /// severity (warning|error|blocking, error if absent), message (the resource key of the
    /// message, SVM.Messages.&lt;RuleType&gt; if absent) and condition (an XPath on the project:
    /// the rule applies only where it yields true or a node), and a child wrongLeaf
    /// (a leaf identifier pointed at in the results instead of the rule's own leaf).
    /// </summary>
    internal abstract class Rule
    {
        private readonly RuleType _ruleType;
        private readonly Severity _severity;
        private readonly string _messageKey;
        private readonly string _condition;

        internal Rule(XmlNode node, RuleType ruleType)
        {
            _ruleType = ruleType;
            CheckId = -1;
            XmlAttribute severity = node.Attributes["severity"];
            _severity = severity == null ? Severity.ERROR : RuleParser.ParseSeverity(severity.Value);
            XmlAttribute message = node.Attributes["message"];
            _messageKey = message == null ? "SVM.Messages." + ruleType : message.Value;
            XmlAttribute condition = node.Attributes["condition"];
            _condition = condition == null ? null : condition.Value;
            XmlNode wrongLeaf = node.SelectSingleNode("wrongLeaf");
            WrongLeaf = wrongLeaf == null ? null : RuleParser.ParseNodeIdentifier(wrongLeaf);
        }

        internal int CheckId { get; set; }

        internal NodesIdentifier WrongLeaf { get; private set; }

        internal bool CheckIfCanBeApplied(XDocument prj)
        {
            if (string.IsNullOrEmpty(_condition))
                return true;
            object result = prj.XPathEvaluate(_condition);
            if (result is bool)
                return (bool)result;
            var nodes = result as IEnumerable;
            return nodes == null || nodes.Cast<object>().Any();
        }

        internal abstract ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription);

        internal Severity GetSeverity()
        {
            return _severity;
        }

        internal string GetErrorMessage(string[] args)
        {
            return string.Format(Localize.GetString(_messageKey), args);
        }

        internal string GetWrongLeaf(NodesIdentifier nid)
        {
            return (WrongLeaf ?? nid).GetWrongLeaf();
        }

        internal string GetWrongLeafDataSource(NodesIdentifier nid)
        {
            return (WrongLeaf ?? nid).DataSource;
        }

        internal string GetWrongLeafLeaf(NodesIdentifier nid)
        {
            return (WrongLeaf ?? nid).Leaf;
        }

        /// <summary>The description of the leaf from the caller's table (the descriptions of its
        /// parameters, joined), else the leaf itself.</summary>
        internal static string GetLeafDescription(Hashtable htLeafDescription, string leaf)
        {
            object description = htLeafDescription == null || leaf == null ? null : htLeafDescription[leaf];
            List<string> descriptions = description as List<string>;
            if (descriptions != null)
                return descriptions.Count == 0 ? leaf : SVMUtility.GetListDescription(descriptions.Distinct().ToList());
            return description == null ? leaf : description.ToString();
        }

        internal static bool ExistLeaf(XmlDocument doc, string xpath, out XmlNode node)
        {
            node = doc.SelectSingleNode(xpath);
            return node != null;
        }

        /// <summary>The bound of the item id, or the one bound that has no item.</summary>
        internal UInt64 GetBound(string id, List<DynamicValidationInfos> bounds)
        {
            DynamicValidationInfos info = DynamicValidationInfos.GetSingleValidationInfoById(id, bounds)
                                          ?? (bounds != null && bounds.Count == 1 && bounds[0].Id == null ? bounds[0] : null);
            UInt64 bound;
            if (info == null || !UInt64.TryParse(info.Value, out bound))
                throw new BTException(string.Format(Localize.GetString("err.BoundNotFound"), _ruleType, id));
            return bound;
        }
    }
}
