/*
 * Turns the rule configuration XML into Rules objects, and gives rule factories and checks shared
 * helpers to read node identifiers, address-overlap settings, control nodes, severities and
 * comparison values from rule elements. The file-based ParseRules loads the document. The private
 * ParseRules then walks the root rules element and attaches the parsed checks, the rules placed
 * directly under the root, and the rules nested under each check element, tagged with that check's
 * integer id. Each rule element becomes a Rule through ParseRule and RuleFactory. Failures surface
 * as BTException with a localized message, and other exception types are wrapped into one.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Model;
using CalraVia.SVM.Model.Checks;
using CalraVia.SVM.Factory;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Utility;
using System.IO;
using CalraVia.SVM.Localization;
using calravia.common.SVM.src.utility;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Parser
{
    /// <summary>
    /// This parser manages the svm_configuration.xml configuration file.
    /// </summary>
    internal class RuleParser
    {
        #region Constants

        /// <summary>
        /// Attribute names read from rule elements: the base address, lower bound, upper bound and
        /// isSingle names drive ParseNodesIdentifierForAddressOverlap, while _leaf is the default
        /// leaf attribute for ParseNodeIdentifier.
        /// </summary>
        private const string _baseAddressLeaf = "baseAddress";
        private const string _lowerBoundLeaf = "lowerBound";
        private const string _upperBoundLeaf = "upperBound";
        private const string _isSingleLeaf = "isSingle";
        private const string _leaf = "leaf";
        /// <summary>
        /// Severity names are compared against the lowered input, so these must stay lowercase for
        /// ParseSeverity to match them.
        /// </summary>
        private const string _warning = "warning";
        private const string _blocking = "blocking";
        private const string _error = "error";
        private const string _nameAttribute = "name";
        private const string _dataSourceAttribute = "dataSource";
        private const string _rootNode = "rules";
        private const string _ruleNode = "rule";
        private const string _attribute = "attribute";
        private const string _modeAttribute = "mode";
        private const string _operatorAttribute = "op";
        private const string _compareLeaf = "compare";
        private const string _valueLeaf = "value";

        /// <summary>
        /// The exceptions attribute holds several values in one string split on this separator; for
        /// example "A|B" yields two comparison values.
        /// </summary>
        private const string _exceptionAttribute = "exceptions";
        private const char _exceptionAttributeSeparator = '|';

        #endregion

        #region Private methods

        private static Rules ParseRules(XmlDocument confXml)
        {
            // An empty Rules is returned when the document or its root element is missing, so this
            // path gives a collection rather than null.
            Rules ruleCollection = new Rules();

            if (confXml != null)
            {
                XmlNode ruleRootNode = confXml.SelectSingleNode(_rootNode);
                if (ruleRootNode != null)
                {
                    // Checks are read from the same root element as the rules and stored on the
                    // collection alongside them.
                    Checks checks = ChecksParser.ParseChecks(ruleRootNode);
                    ruleCollection.SetChecks(checks);

                    XmlNodeList xRules = ruleRootNode.SelectNodes(_ruleNode);
                    if (xRules != null)
                    {
                        foreach (XmlNode node in xRules)
                        {
                            try
                            {
                                // Rules placed directly under the root get no check id.
                                ruleCollection.AddRule(ParseRule(node, null));
                            }
                            // Using try/catch block, because all internals exceptions have been already shown (by other methods such as ParseRule)
                            // so the following catch catches only the outside exception of this method 
                            catch (Exception exc)
                            {
                                // A BTException from ParseRule already carries a specific message
                                // and is rethrown unchanged; any other exception is replaced by a
                                // generic message quoting the whole rule element.
                                throw exc is BTException ? exc : new BTException(String.Format(Localize.GetString("err.RuleNodeNotValid"), node.OuterXml));
                            }
                        }
                    }

                    XmlNodeList xChecks = ruleRootNode.SelectNodes("check");
                    if (xChecks != null)
                    {
                        foreach (XmlNode checknode in xChecks)
                        {
                            int id;
                            // Check elements without an integer id attribute are skipped together
                            // with every rule inside them; for example id="x" fails TryParse and
                            // that check is ignored.
                            if (checknode == null
                                || checknode.Attributes == null
                                || checknode.Attributes["id"] == null
                                || !int.TryParse(checknode.Attributes["id"].Value, out id))
                                continue;
                            XmlNodeList xRulesInCheck = checknode.SelectNodes(_ruleNode);
                            if (xRulesInCheck != null)
                            {
                                foreach (XmlNode node in xRulesInCheck)
                                {
                                    // Unlike the root loop, exceptions here are not wrapped
                                    // locally; they reach the file-based ParseRules, which turns
                                    // any non-BTException into a configuration-not-valid message.
                                    ruleCollection.AddRule(ParseRule(node, id));

                                }
                            }
                        }
                    }
                }
            }

            return ruleCollection;
        }

        private static Rule ParseRule(System.Xml.XmlNode n, int? checkId)
        {
            // The name attribute is mandatory because it selects the Rule implementation in
            // RuleFactory.GetRule.
            if (n.Attributes == null || n.Attributes[_nameAttribute] == null)
            {
                throw new BTException(String.Format(Localize.GetString("err.RuleNodeAttributeMandatory"), _nameAttribute));
            }

            string ruleName = n.Attributes[_nameAttribute].Value;
            RuleFactory ruleFactory = new RuleFactory();

            Rule rule =  ruleFactory.GetRule(ruleName, n);
            // CheckId is only assigned for rules nested in a check element; otherwise it keeps the
            // Rule's default.
            if (checkId != null)
                rule.CheckId = checkId.Value;

            return rule;
        }

        #endregion
        #region Internal methods

        internal static Rules ParseRules(string xmlFileName)
        {
            // A null or empty path returns null instead of throwing, unlike a path to a missing
            // file.
            if (string.IsNullOrEmpty(xmlFileName))
                return null;

            XmlDocument conf_xml = new XmlDocument();

            try
            {
                // A missing file raises its own BTException, so it is reported with the file name
                // rather than as an invalid document.
                if (!File.Exists(xmlFileName))
                    throw new BTException(String.Format(Localize.GetString("err.ConfXmlNotFound"), xmlFileName));

                conf_xml.Load(xmlFileName);

                return ParseRules(conf_xml);
            }
            catch (Exception exc)
            {
                // Load errors such as malformed XML, and any non-BTException raised while parsing,
                // become one ConfXmlNotValid message naming the file.
                if (exc is BTException)
                    throw exc;
                else
                    throw new BTException(String.Format(Localize.GetString("err.ConfXmlNotValid"), xmlFileName));
            }
            finally
            {
                conf_xml = null;
            }
        }
        
        /// <summary>
        /// This method parse a generic NodesIdentifier 
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node)
        {
            // Defaults to the leaf attribute and no base path.
            return ParseNodeIdentifier(node, _leaf);
        }

        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node, string leafNode)
        {
            return ParseNodeIdentifier(node, leafNode, null);
        }

        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node, string leafNode, string codeBaseXPath)
        {
            try
            {
                // A missing requested attribute means the identifier is not configured, and this
                // is signalled by null rather than an error; ParseNodesIdentifierForAddressOverlap
                // relies on this to fall back to the leaf attribute.
                if (node.Attributes[leafNode] == null)
                    return null;

                // A non-empty base path gets a trailing slash so it can be prefixed directly; for
                // example codeBaseXPath "cfg" becomes "cfg/".
                string sCodeBaseXPath = String.IsNullOrEmpty(codeBaseXPath) ? String.Empty : String.Format("{0}/", codeBaseXPath);

                bool bUsedDataSource = false;

                NodesIdentifier nId = new NodesIdentifier();

                if (node.Attributes[_dataSourceAttribute] != null)
                {
                    bUsedDataSource = true;

                    // When a data source is given, only it receives the base path; the leaf
                    // assigned below is then left unprefixed.
                    nId.DataSource = String.Format("{0}{1}", sCodeBaseXPath, node.Attributes[_dataSourceAttribute].Value);
                }
                if (node.Attributes["start"] != null)
                {
                    // start and end use Int32.Parse, so a non-numeric value throws and is reported
                    // as an invalid rule node by the catch below.
                    nId.Start = Int32.Parse(node.Attributes["start"].Value);
                }
                if (node.Attributes["end"] != null)
                {
                    nId.End = Int32.Parse(node.Attributes["end"].Value);
                }
                if (node.Attributes["itemLeaf"] != null)
                {
                    nId.Item = node.Attributes["itemLeaf"].Value;
                }
                if (node.Attributes[_attribute] != null)
                {
                    nId.Attribute = node.Attributes[_attribute].Value;
                }
                // The direction defaults to FromStartToEnd; subFromEnd switches it only when it
                // parses as true, and an unparsable value silently keeps the default.
                nId.SubstringOperationDirection = SubstringOperation.FromStartToEnd;
                Boolean subFromEnd;
                if ((node.Attributes["subFromEnd"] != null) && (bool.TryParse(node.Attributes["subFromEnd"].Value, out subFromEnd)))
                {
                    if (subFromEnd)
                    {
                        nId.SubstringOperationDirection = SubstringOperation.FromEndToStart;
                    }
                }
                if (node.Attributes["useTab"] != null)
                {
                    // Unlike subFromEnd, useTab uses Boolean.Parse, so an invalid value makes the
                    // whole rule node invalid.
                    nId.UseTab = Boolean.Parse(node.Attributes["useTab"].Value);
                }
                if (node.Attributes[_exceptionAttribute] != null)
                {
                    // Exception values of regular-expression type are only available through
                    // ParseExceptionNode; this attribute yields plain values.
                    XmlAttribute exceptionAttribute = node.Attributes[_exceptionAttribute];
                    
                    //To maintain backward compatibility at the moment Exception are assumed as Value not RegEx
                    nId.Exceptions = ParseExceptions(exceptionAttribute.Value, ComparisonValueType.Value);
                }

                string nodeXPath = node.Attributes[leafNode].Value;

                // Example: with codeBaseXPath "cfg", dataSource "items" and leaf "addr",
                // DataSource is "cfg/items" and Leaf stays "addr"; without a dataSource, Leaf
                // becomes "cfg/addr".
                nId.Leaf = bUsedDataSource ? nodeXPath : String.Format("{0}{1}", sCodeBaseXPath, nodeXPath);

                XmlNodeList additionals = node.SelectNodes("additionalInfo");
                if ((additionals != null) && (additionals.Count > 0))
                {
                    AdditionalInfo additionalinfo;
                    // Each additionalInfo child adds one entry; its type and name are optional and
                    // keep their defaults when absent.
                    foreach (XmlNode add in additionals)
                    {
                        additionalinfo = new AdditionalInfo();
                        if (add.Attributes["type"] != null)
                        {
                            additionalinfo.InfoType = AdditionalInfo.TypeParser(add.Attributes["type"].Value);
                        }
                        if (add.Attributes[_nameAttribute] != null)
                        {
                            additionalinfo.ElementName = add.Attributes[_nameAttribute].Value;
                        }
                        nId.AdditionalInfos.Add(additionalinfo);
                    }
                }
                else if (bUsedDataSource) //backward compatibility
                {
                    // When a data source is used but no additionalInfo is declared, one default
                    // entry is still added.
                    nId.AdditionalInfos.Add(new AdditionalInfo());
                }

                return nId;
            }
            catch (Exception e)
            {
                // A BTException passes through unchanged; anything else, such as a failed Parse
                // above, becomes err.RuleNodeNotValid with the node's XML.
                if (e is BTException)
                    throw e;
                else
                    throw new BTException(Localize.GetString("err.RuleNodeNotValid", node.OuterXml));
            }
        }

        private static ComparisonValue[] ParseExceptions(string rawException, ComparisonValueType comparisonType)
        {
            if (rawException == null)
                return null;

            // Each piece of the split string becomes one ComparisonValue of the given type, in
            // order; a string without the separator yields a single entry.
            String[] exceptions = rawException.Split(_exceptionAttributeSeparator);
            ComparisonValue[] retValue = new ComparisonValue[exceptions.Length];
            for (int i = 0; i < exceptions.Length; i++)
            {
                retValue[i] = new ComparisonValue(exceptions[i], comparisonType);
            }

            return retValue;
        }
        
        internal static ComparisonValue[] ParseExceptionNode(XmlNode exceptionNode)
        {
           // The node's type attribute decides whether every split piece is a plain value or a
           // regular expression; a null node yields null.
           ComparisonValue comparisonValue = ParseComparisonValueNode(exceptionNode);
           if(comparisonValue != null)
           {
               return ParseExceptions(comparisonValue.Value, comparisonValue.Type);
           }
           else
           {
               return null;
           }
        }
       
        internal static NodesIdentifierForAddressOverlap ParseNodesIdentifierForAddressOverlap(XmlNode node)
        {
            return ParseNodesIdentifierForAddressOverlap(node, null);
        }

        internal static NodesIdentifierForAddressOverlap ParseNodesIdentifierForAddressOverlap(XmlNode node, string codeBaseXPath)
        {
            // Non-element nodes, such as comments or text, yield null.
            if (node.NodeType != XmlNodeType.Element)
                return null;

            // The baseAddress attribute is kept as an XPath, not a number; GetValues later selects
            // that node in the data document and adds its integer content to every address, using
            // 0 when the node is absent or not an integer.
            string baseAddress = node.Attributes[_baseAddressLeaf] == null ? null : node.Attributes[_baseAddressLeaf].Value;

            NodesIdentifier lBoundNI = ParseNodeIdentifier(node, _lowerBoundLeaf, codeBaseXPath);

            // Without a lowerBound attribute the element describes single addresses read from
            // leaf, built with the one-node constructor; if leaf is also absent, the identifier
            // passed in is null.
            if (lBoundNI == null)
            {
                NodesIdentifier n = ParseNodeIdentifier(node, _leaf, codeBaseXPath);
                return new NodesIdentifierForAddressOverlap(n, baseAddress);
            }

            // upperBound and isSingle are optional and may be null. When present, GetValues
            // expands each lower bound into every address up to its matching upper bound, unless
            // the matching isSingle value is "0". For example lower 10, upper 12 and base address
            // 100 give 110, 111 and 112.
            NodesIdentifier uBoundLeaf = ParseNodeIdentifier(node, _upperBoundLeaf, codeBaseXPath);

            NodesIdentifier isSingle = ParseNodeIdentifier(node, _isSingleLeaf, codeBaseXPath);

            return new NodesIdentifierForAddressOverlap(lBoundNI, uBoundLeaf, isSingle, baseAddress);
        }

        internal static Severity ParseSeverity(String severity)
        {
            // Matching ignores case, so "Warning" maps to WARNING, and an unknown name maps to
            // NONE instead of failing.
            switch (severity.ToLower())
            {
                case _warning :
                    return Severity.WARNING;
                case _blocking :
                    return Severity.BLOCKING;
                case _error :
                    return Severity.ERROR;
                default://Not a valid severity
                    return Severity.NONE;
            }
        }
 
        internal static ControlNode ParseControlNode(XmlNode node)
        {
            try
            {
                // A missing node or one without attributes means no control is configured and
                // yields null; a node that has attributes must then be complete.
                if (node == null || node.Attributes.Count == 0)
                    return null;

                //Mandatory parameters check
                if (node.Attributes[_dataSourceAttribute] == null ||
                    String.IsNullOrEmpty(node.Attributes[_dataSourceAttribute].InnerText) ||
                    node.Attributes[_leaf] == null ||
                    String.IsNullOrEmpty(node.Attributes[_leaf].InnerText))
                {
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
                }

                ControlNode control = new ControlNode();

                control.DataSource = node.Attributes[_dataSourceAttribute].InnerText;
                control.Leaf = node.Attributes[_leaf].InnerText;
                if (node.Attributes[_attribute] != null && !string.IsNullOrEmpty(node.Attributes[_attribute].InnerText))
                    control.Attribute = node.Attributes[_attribute].InnerText;
                // mode is optional, but once given it requires a non-empty op attribute.
                if (node.Attributes[_modeAttribute] != null && !string.IsNullOrEmpty(node.Attributes[_modeAttribute].InnerText))
                {
                    control.Mode = node.Attributes[_modeAttribute].InnerText;
                    if (node.Attributes[_operatorAttribute] == null || string.IsNullOrEmpty(node.Attributes[_operatorAttribute].InnerText))
                        throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));

                    control.Operator = node.Attributes[_operatorAttribute].InnerText;
                }

                // compare and value are child elements, not attributes, and both must have
                // non-empty text.
                XmlNode n = node.SelectSingleNode(_compareLeaf);
                if (n == null || string.IsNullOrEmpty(n.InnerText))
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));

                control.Compare = n.InnerText;

                n = node.SelectSingleNode(_valueLeaf);
                if (n == null || string.IsNullOrEmpty(n.InnerText))
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));

                control.Value = n.InnerText;

                return control;
            }
            catch (Exception e)
            {
                // An unexpected exception is reported with the same ControlNodeNotValid message as
                // the explicit checks.
                if (e is BTException)
                    throw e;
                else
                    throw new BTException(Localize.GetString("err.ControlNodeNotValid", node.OuterXml));
            }

        }

        internal static ComparisonValue ParseComparisonValueNode(XmlNode node)
        {
            if (node == null)
                return null;
            
            string typeStr = null;
            if (node.Attributes != null)
            {
                XmlAttribute typeAttribute = node.Attributes["type"];
                if (typeAttribute != null)
                {
                    typeStr = typeAttribute.Value;
                }
            }
            // Without a type attribute, or with any type other than regex or regexp, the value is
            // compared literally.
            ComparisonValueType type = ParseComparisionValueType(typeStr);

            return new ComparisonValue(node.InnerText, type);

        }

        internal static ComparisonValueType ParseComparisionValueType(String type)
        {
            // The comparison ignores case, so "RegEx" and "REGEXP" both select RegularExpression.
            if (!string.IsNullOrEmpty(type) && (type.ToLower().Equals("regex") || type.ToLower().Equals("regexp")))
                return ComparisonValueType.RegularExpression;
            else
                return ComparisonValueType.Value;
        }
        #endregion
    }
}
