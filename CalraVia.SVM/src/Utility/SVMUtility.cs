/*
 * Pulls values out of XML project documents for validation and finds address overlaps. Each
 * retrieval method selects the item nodes given by a NodesIdentifier's item XPath, picks a value
 * node per item, reads either a named attribute or the node content, and returns the value with
 * the item's id and a rebuilt XPath of the node. RetrieveItemsToEvaluate collects the "id"
 * attributes of items whose control condition holds, and RetrieveValuesConditioned then keeps only
 * items whose "id" is in such a list. The address helpers work on plain string values:
 * GetOccupiedAddresses merges them, CheckOverlap intersects two sets, and FindOverlaps reports
 * repeated values. The only shared state is the static list of node names whose attributes appear
 * in rebuilt paths.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace CalraVia.SVM.Utility
{
    internal class SVMUtility
    {
        #region Nested classes/enums

        /// <summary>
        /// Selects how ValueMustBeChecked filters a retrieved value; Undefined has no case there,
        /// so passing it ends in an exception.
        /// </summary>
        internal enum DynamicValidationInfosFilterType
        {
            Undefined = -1,
            None = 0,
            CheckStringPresence = 1
        }
        #endregion

        /// <summary>
        /// Retrieves a list of strings (i.e. CDIs) deriving from the an XPath 
        /// </summary>
        /// <param name="doc">XmlDocumebt that must be opened</param>
        /// <param name="nid">Nodes identifier object encapsulating the information about the values to retrieve</param>
        /// <returns>List containing values (CDIs)</returns>
        internal static List<DynamicValidationInfos> RetrieveValues(
            XmlDocument doc, NodesIdentifier nid)
        {
            // The shorter overloads all forward to the full RetrieveValues with no fixed leaves,
            // no filter and an empty parameter array.
            return RetrieveValues(doc, nid, null, SVMUtility.DynamicValidationInfosFilterType.None, new object[] { });
        }

        internal static List<DynamicValidationInfos> RetrieveValues(
            XmlDocument doc, NodesIdentifier nid, Dictionary<string, string> fixedLeaves)
        {
            return RetrieveValues(doc, nid, fixedLeaves, SVMUtility.DynamicValidationInfosFilterType.None, new object[] { });
        }

        internal static List<DynamicValidationInfos> RetrieveValues(
            XmlDocument doc, NodesIdentifier nid,
            SVMUtility.DynamicValidationInfosFilterType filterType, params object[] parameters )
        {
            return RetrieveValues(doc, nid, null, filterType, parameters);
        }

        /// <summary>
        /// For each item node matched by the item XPath, takes the Leaf child when DataSource is
        /// set (otherwise the item itself), drops items failing the fixed leaf conditions, reads
        /// the value, rebuilds the node's path, filters the value and applies the substring step
        /// before adding the result; a null document, null identifier or no matching items gives an
        /// empty list.
        /// </summary>
        internal static List<DynamicValidationInfos> RetrieveValues(
            XmlDocument doc, NodesIdentifier nid, Dictionary<string, string> fixedLeaves,
            SVMUtility.DynamicValidationInfosFilterType filterType, params object[] parameters )
        {
            if ((nid == null) ||
                (doc == null))
            {
                return new List<DynamicValidationInfos>();
            }

            // Retrieve all nodes ( items )
            XmlNodeList allItemsNodeList = doc.SelectNodes(nid.GetItemLeaf());
            if ((allItemsNodeList == null) ||
                (allItemsNodeList.Count == 0))
            {
                return new List<DynamicValidationInfos>();
            }

            List<DynamicValidationInfos> dynInfos = new List<DynamicValidationInfos>();
            foreach (XmlNode itemNode in allItemsNodeList)
            {
                // For each item, retrieve the specified child nodes
                XmlNode node = (nid.DataSource != null) ?
                    itemNode.SelectSingleNode(nid.Leaf) :
                    itemNode;

                #region Retrieve tags and
                // Keeps the non-positional predicates written in the DataSource and Leaf XPaths,
                // so they can be put back into the rebuilt path, which carries attributes only for
                // item and tabPage nodes.
                Dictionary<string, string> dsAttrDict = null;
                if (nid.DataSource != null)
                {
                    dsAttrDict = GetTagAttributesSection(nid.DataSource);
                }

                Dictionary<string, string> valueAttrDict = null;
                if (nid.Leaf != null)
                {
                    valueAttrDict = GetTagAttributesSection(nid.Leaf);
                }
                #endregion

                // All fixed leaves must match: each key is an XPath relative to the item and its
                // node's InnerXml must equal the value exactly (ordinal, case-sensitive); one
                // missing node or mismatch skips the item.
                if ((fixedLeaves != null) && (fixedLeaves.Count > 0))
                {
                    bool itemMeetsCondition = true;
                    foreach (var keyValuePair in fixedLeaves)
                    {
                        string fixedLeafPath = keyValuePair.Key;
                        string fixedLeafValue = keyValuePair.Value;
                        XmlNode fixedLeafNode = itemNode.SelectSingleNode(fixedLeafPath);
                        if (fixedLeafNode == null ||
                            !fixedLeafNode.InnerXml.Equals(fixedLeafValue))
                        {
                            itemMeetsCondition = false;
                            break;
                        }
                    }

                    if (!itemMeetsCondition) { continue; }
                }
                
                if (node != null)
                {
                    // The attribute's text is used only when an attribute is named and present on
                    // the node; otherwise the node's InnerXml, markup included, is the value.
                    string res = (nid.Attribute != null) &&
                                (node.Attributes[nid.Attribute] != null) ?
                        node.Attributes[nid.Attribute].InnerText :
                        node.InnerXml;

                    string itemID = nid.GetAdditionalInfo(itemNode);

                    string fullXPath = FindXmlNodeFullXPath(node);
                    // DataSource predicates are added first, then Leaf ones; each goes after every
                    // path segment whose whole text equals the tag name.
                    fullXPath = AddTagAttributes(AddTagAttributes(fullXPath, dsAttrDict), valueAttrDict);

                    // A value is dropped when it matches an exception or fails the filter, and
                    // also when PerformSubstringOperation returns false.
                    if (ValueMustBeChecked(res, nid.Exceptions, filterType, parameters))
                    {
                        string postOperationValue;
                        if (NodesIdentifier.PerformSubstringOperation(res, out postOperationValue, nid))
                        {
                            // Aggiungo l'elemento
                            dynInfos.Add(new DynamicValidationInfos(itemID, postOperationValue, fullXPath));
                        }
                    }
                }
            }
            return dynInfos;
        }

        private static Dictionary<string, string> GetTagAttributesSection(string xpath)
        {
            if (string.IsNullOrEmpty(xpath))
            {
                return new Dictionary<string, string>();
            }

            string[] tags = xpath.Split('/');
            Dictionary<string, string> attrDict = new Dictionary<string, string>();

            foreach (string tag in tags)
            {
                int indexBefore = tag.IndexOf('[');
                int indexAfter = tag.IndexOf(']');
                if (indexBefore >= 0 && indexAfter >= 0)
                {
                    // For "data[@k='v']", tagName is "data", tagAttrValue is "[@k='v']" and
                    // tagIndex is "@k='v'", the text between the brackets.
                    string tagName = tag.Substring(0, indexBefore);
                    string tagAttrValue = tag.Substring(indexBefore, indexAfter - indexBefore + 1);
                    string tagIndex = indexAfter > indexBefore ?
                        tag.Substring(indexBefore + 1, indexAfter - indexBefore - 1) : tagAttrValue;
                    //Not considering section that matches with current tag is it contains numbers.
                    //So removing tag is it is on a virtual device
                    int tagNumber = -1;
                    if (!int.TryParse(tagIndex, out tagNumber))
                        if (!attrDict.ContainsKey(tagName))
                        {
                            attrDict.Add(tagName, tagAttrValue);
                        }
                }
            }
            return attrDict;
        }

        private static string AddTagAttributes(string xPath, Dictionary<string, string> tagAttrDict)
        {
            if (tagAttrDict == null || tagAttrDict.Count == 0)
            {
                return xPath;
            }
            string[] xPathTags = xPath.Split('/');
            string updatedXPath = string.Empty;
            string attrValue;

            foreach (string tagName in xPathTags)
            {
                attrValue = string.Empty;
                if (tagAttrDict.ContainsKey(tagName))
                {
                    attrValue = tagAttrDict[tagName];
                }
                updatedXPath += tagName + attrValue + "/";
            }

            // Every segment is followed by "/", so this removes the one trailing separator.
            if (updatedXPath.Length > 0)
            {
                updatedXPath = updatedXPath.Substring(0, updatedXPath.Length - 1);
            }

            return updatedXPath;
        }

        /// <summary>
        /// Like RetrieveValues but always selects the Leaf relative to the item, whether or not
        /// DataSource is set, and keeps only items whose "id" attribute is in idsToCheck. The value
        /// falls back to InnerText rather than InnerXml, and no exceptions, filter, substring step
        /// or predicate rebuilding are applied.
        /// </summary>
        internal static List<DynamicValidationInfos> RetrieveValuesConditioned(
            XmlDocument doc, NodesIdentifier nid, List<string> idsToCheck)
        {
            if ((nid == null) ||
                (doc == null))
            {
                return new List<DynamicValidationInfos>();
            }

            // Retrieve all nodes
            XmlNodeList allItemsNodeList = doc.SelectNodes(nid.GetItemLeaf());
            if ((allItemsNodeList == null) ||
                (allItemsNodeList.Count == 0))
            {
                return new List<DynamicValidationInfos>();
            }
           
            List<DynamicValidationInfos> dynInfos = new List<DynamicValidationInfos>();

            foreach (XmlNode itemNode in allItemsNodeList)
            {
                // For each item, retrieve the specified child nodes
                if (itemNode != null)
                {
                    XmlNode node = itemNode.SelectSingleNode(nid.Leaf);

                    // Reads the "id" attribute of every item, including those whose Leaf is
                    // missing, so each selected item is expected to carry one.
                    string itemID = itemNode.Attributes["id"].Value;
                    if (node != null && idsToCheck.Contains(itemID))
                    {
                        // RT_192 - 03/11/2011 - Correzione: Bisogna controllare anche che l'attributo cercato sia diverso da null
                        string res = (nid.Attribute != null) &&
                                    (node.Attributes[nid.Attribute] != null) ?
                            node.Attributes[nid.Attribute].InnerText :
                            node.InnerText;

                        // The path keeps the default attribute rule: item and tabPage segments
                        // carry their attributes.
                        string fullXPath = FindXmlNodeFullXPath(node);

                        // Aggiungo l'elemento
                        dynInfos.Add(new DynamicValidationInfos(itemID, res, fullXPath));
                    }
                }
            }
            return dynInfos;
        }

        /// <summary>
        /// Returns the InnerXml of each item's value node together with every additional info of
        /// the identifier, each evaluated against the item node rather than the value node; items
        /// without a value node are skipped.
        /// </summary>
        internal static List<XmlValueWithAdditionalInfos> RetrieveValuesWithAdditionalInfos(
            XmlDocument doc, NodesIdentifier nid)
        {
            if ((nid == null) ||
                (doc == null))
            {
                return new List<XmlValueWithAdditionalInfos>();
            }

            // Retrieve all nodes ( items )
            XmlNodeList allItemsNodeList = doc.SelectNodes(nid.GetItemLeaf());
            if ((allItemsNodeList == null) ||
                (allItemsNodeList.Count == 0))
            {
                return new List<XmlValueWithAdditionalInfos>();
            }

            List<XmlValueWithAdditionalInfos> infList = new List<XmlValueWithAdditionalInfos>();
            foreach (XmlNode dataSourceNode in allItemsNodeList)
            {
                // For each item, retrieve the specified child nodes
                XmlNode valueNode = (nid.DataSource != null) ?
                    dataSourceNode.SelectSingleNode(nid.Leaf) :
                    dataSourceNode;
                if (valueNode == null) { continue; }
                string val = valueNode.InnerXml;

                XmlValueWithAdditionalInfos info = new XmlValueWithAdditionalInfos(val);
                // The additional infos are added in the identifier's list order.
                nid.AdditionalInfos.ForEach(addInfo =>
                    {
                        info.AddAdditionalInfo(addInfo.ElementName, addInfo.GetValue(dataSourceNode));
                    });

                infList.Add(info);
            }

            return infList;
        }

        /// <summary>
        /// Joins only the Value of each entry, in list order.
        /// </summary>
        internal static string GetListDescription(List<DynamicValidationInfos> values)
        {
            List<string> stringList = values.Select<DynamicValidationInfos, string>(inf => inf.Value).ToList();
            return GetListDescription(stringList);
        }

        /// <summary>
        /// Joins the strings with ";" and no trailing separator: ["a", "b"] gives "a;b", one item
        /// gives itself and an empty list gives an empty string.
        /// </summary>
        internal static string GetListDescription(List<string> strList)
        {
            string ret = string.Empty;
            string separator = string.Empty;
            foreach (string inf in strList)
            {
                ret += separator + inf;
                separator = ";";
            }
            return ret;
        }

        #region Filtering

        /// <summary>
        /// Returns false when the value matches the exceptions; otherwise None keeps it and
        /// CheckStringPresence decides by substring presence.
        /// </summary>
        private static bool ValueMustBeChecked(string value, ComparisonValue[] exceptions, 
            SVMUtility.DynamicValidationInfosFilterType filterType, params object[] parameters)
        {
            // Check the exceptions
            if (exceptions != null)
            {
                if (ComparisonValue.CheckAll(exceptions, value))
                {
                    return false;
                }
            }

            bool condition = false;
            switch (filterType)
            {
                case SVMUtility.DynamicValidationInfosFilterType.None:
                    condition = true;
                    break;
                case SVMUtility.DynamicValidationInfosFilterType.CheckStringPresence:
                    // CheckStringPresence needs three parameters in this order: the string to look
                    // for, keep-if-present and keep-if-not-present; fewer or differently typed
                    // parameters throw here.
                    string toCheck = (string)parameters[0];
                    bool keepIfPresent = (bool)parameters[1];
                    bool keepIfNotPresent = (bool)parameters[2];
                    condition = ValueMustBeChecked_StringPresence(value, toCheck, keepIfPresent, keepIfNotPresent);
                    break;
                // Undefined and any other value outside the handled cases throw.
                default:
                    throw new CalraVia.Core.Exceptions.BTException("Tipo di filtro non valido");
            }

            return condition;
        }

        /// <summary>
        /// Found and keepIfPresent gives true; found otherwise gives false; not found gives
        /// keepIfNotPresent. With value "AB12", toCheck "B1", true, false the result is true. The
        /// search is ordinal and case-sensitive.
        /// </summary>
        private static bool ValueMustBeChecked_StringPresence(string value,
            string toCheck, bool keepIfPresent, bool keepIfNotPresent)
        {
            bool containsString = value.Contains(toCheck);

            if (containsString && keepIfPresent)
            {
                return true;
            }
            else if (containsString)
            {
                return false;
            }
            else
            {
                return keepIfNotPresent;
            }
        }

        #endregion

        /// <summary>
        /// Falls back to a new default Rules when the dictionary is null, empty or lacks the device
        /// type; lookup relies on the key type's equality.
        /// </summary>
        internal static Model.Rules GetRulesForDevice(
            Dictionary<Model.DeviceTypeIdentifier, Model.Rules> rulesDictionary,
            Model.DeviceTypeIdentifier deviceType)
        {
            if ((rulesDictionary == null) ||
                (rulesDictionary.Count == 0))
            {
                // Default
                return new Model.Rules();
            }

            return rulesDictionary.ContainsKey(deviceType) ?
                rulesDictionary[deviceType] : new Model.Rules();
        }

        /// <summary>
        /// Creates a xml document containing all input documents
        /// </summary>
        /// <param name="allXmlDocs"></param>
        /// <returns></returns>
        internal static XmlDocument CreateMultiProjectXml(IEnumerable<XmlDocument> allXmlDocs)
        {
            string fileContent = string.Empty;

            const string myRoot = "myDummyRoot";

            // Only each document's root element is copied, so XML declarations are not carried
            // over, and documents without a root element add nothing.
            foreach (XmlDocument xmlDoc in allXmlDocs)
            {
                XmlNode xmlRoot = xmlDoc.DocumentElement;
                if (xmlRoot != null)
                {
                    fileContent += xmlRoot.OuterXml;
                }
            }

            // Adding a root (which doesn't exist in the project file)
            string xmlDocument = string.Format("<{0}>{1}</{0}>", myRoot, fileContent);
            XmlDocument document = new XmlDocument();
            // The extra root makes several top-level elements one well-formed document, so a
            // single XPath can span all inputs; with no input the result holds just the empty
            // wrapper root.
            document.LoadXml(xmlDocument);

            return document;
        }

        // RT_59 - 25/05/2010 - CHECK ON OVERLAPS
        internal static List<calravia.common.SVM.src.utility.AddressOverlapInfo> FindOverlaps(
            List<calravia.common.SVM.src.utility.AddressOverlapInfo> overlaps)
        {
            // Possibilità:
            // overlaps contiene al massimo duplicati
            // overlaps contiene overlaps su indirizzi diversi.

            // Create a dictionary in which store the values
            List<string> dict = new List<string>();

            // Create a list in which store the overlaps
            List<string> checkedOverlaps = new List<string>();
            // Returns at most one entry per repeated value: the second occurrence. For values A,
            // B, A, A, B the result holds the third entry (A) and the fifth (B); values seen only
            // once are not reported.
            List<calravia.common.SVM.src.utility.AddressOverlapInfo> finalList = new List<calravia.common.SVM.src.utility.AddressOverlapInfo>();

            foreach (calravia.common.SVM.src.utility.AddressOverlapInfo infos in overlaps)
            {
                string addr = infos.Value;
                // dict holds every value seen so far and checkedOverlaps those already reported,
                // so a value seen a third time adds nothing.
                if (dict.Contains(addr) == true)
                {
                    if (checkedOverlaps.Contains(addr) == false)
                    {
                        // New registration
                        checkedOverlaps.Add(addr);

                        // Adding information to the final result set
                        finalList.Add(infos);
                    }
                }
                else
                {
                    // No need to check the overlap
                    dict.Add(addr);
                }
            }

            return finalList;
        }

        // RT_59 - 25/05/2010 - CHECK ON OVERLAPS
        // It returns list of occupaied addresses
        internal static List<string> GetOccupiedAddresses(List<calravia.common.SVM.src.utility.AddressOverlapInfo> addresses)
        {
            // Wraps the single list so both overloads share one implementation.
            return GetOccupiedAddresses(new List<List<calravia.common.SVM.src.utility.AddressOverlapInfo>>()
            {
                addresses
            });
        }

        // RT_59 - 25/05/2010 - CHECK ON OVERLAPS
        // It returns list of occupaied addresses
        internal static List<string> GetOccupiedAddresses(List<List<calravia.common.SVM.src.utility.AddressOverlapInfo>> addressesList)
        {
            // Collects distinct values in first-seen order across all lists; [A, B] and [B, C]
            // give A, B, C.
            List<string> occupiedAddresses = new List<string>();
            foreach (var addresses in addressesList)
            {
                foreach (calravia.common.SVM.src.utility.AddressOverlapInfo address in addresses)
                {
                    if (!occupiedAddresses.Contains(address.Value))
                    {
                        occupiedAddresses.Add(address.Value);
                    }
                }
            }

            return occupiedAddresses;
        }

        // RT_59 - 25/05/2010 - CHECK ON OVERLAPS
        internal static bool CheckOverlap(List<string> l1, List<string> l2, out List<string> overlap)
        {
            // Intersect yields the distinct values of l1 that also occur in l2, in l1 order: ["1",
            // "2", "2"] and ["2", "3"] give ["2"].
            overlap = l1.Intersect(l2).ToList();
            return overlap.Count() >= 1;
        }

        /// <summary>
        /// For each item, gathers the values of every node matching the control Leaf (named
        /// attribute if present, else InnerText) and keeps the item's "id" when IsControlCondition
        /// accepts them; items without a matching Leaf are never kept. The ids feed
        /// RetrieveValuesConditioned.
        /// </summary>
        internal static List<string> RetrieveItemsToEvaluate(
            XmlDocument doc, ControlNode controlNode)
        {
            List<string> idsToCheck = new List<string>();

            if ((controlNode == null) ||
                (doc == null))
            {
                return idsToCheck;
            }

            // Retrieve all nodes ( items )
            XmlNodeList allItemsNodeList = doc.SelectNodes(controlNode.GetItemLeaf());
            if ((allItemsNodeList == null) ||
                (allItemsNodeList.Count == 0))
            {
                return idsToCheck;
            }

            List<string> dynInfos = new List<string>();
            foreach (XmlNode itemNode in allItemsNodeList)
            {
                // One list is reused for every item, so it must be cleared before the item's
                // values are gathered.
                dynInfos.Clear();

                // For each item, retrieve the specified child nodes
                XmlNodeList valueNodeList = itemNode.SelectNodes(controlNode.Leaf);
                if ((valueNodeList != null) &&
                    (valueNodeList.Count > 0))
                {
                    foreach (XmlNode valueNode in valueNodeList)
                    {
                        string res = (controlNode.Attribute != null) &&
                                    (valueNode.Attributes[controlNode.Attribute] != null) ?
                            valueNode.Attributes[controlNode.Attribute].InnerText :
                            valueNode.InnerText;

                        dynInfos.Add(res);
                    }

                    // If condition is not met, item should not be evaluated
                    if ((dynInfos.Count > 0) && controlNode.IsControlCondition(dynInfos))
                    {
                        // Items that pass the condition must carry an "id" attribute.
                        idsToCheck.Add(itemNode.Attributes["id"].InnerText);
                    }
                }
            }

            return idsToCheck;
        }

        /// <summary>
        /// Splits addresses into runs of consecutive integers after sorting the caller's list in
        /// place. [7, 3, 4, 5, 9] sorts to [3, 4, 5, 7, 9] and gives (3,5), (7,7), (9,9); a single
        /// address gives one group with Min equal to Max. Duplicates differ by 0 and stay in the
        /// same run.
        /// </summary>
        private static IEnumerable<AddressGroup> IdentifyContinousAddressesGroup(List<int> addresses)
        {
            if (addresses == null || addresses.Count == 0)
            {
                return new List<AddressGroup>();
            }

            addresses.Sort();
            List<AddressGroup> groupList = new List<AddressGroup>();
            // A min of -1 marks that no run has started yet.
            int min = -1;
            int max = -1;

            for (int i = 0; i < addresses.Count; i++)
            {
                int current = addresses[i];
                if (min < 0)
                {
                    min = current;
                    if (i == addresses.Count - 1)
                    {
                        groupList.Add(new AddressGroup(min, current));
                    }
                }
                else
                {
                    // A gap larger than one closes the run at the previous value and starts a new
                    // one at the current value.
                    if ((current - max) > 1)
                    {
                        groupList.Add(new AddressGroup(min, max));
                        min = current;
                    }
                    // The last address always closes the open run, whether it extended the run or
                    // started a new one.
                    if (i == addresses.Count - 1)
                    {
                        groupList.Add(new AddressGroup(min, current));
                    }
                }
                max = current;
            }
            return groupList;
        }

        #region Zone Proeprties

        /// <summary>
        /// By default only item and tabPage segments carry their attributes.
        /// </summary>
        internal static string FindXmlNodeFullXPath(XmlNode node)
        {
            return FindXmlNodeFullXPath(node, true, _nodeNameWithAttributes);
        }

        /// <summary>
        /// Walks up through ParentNode, putting each ancestor's segment in front. For a "value"
        /// element under "data" under root "root", the document node adds an empty segment, giving
        /// "/root/data/value", and the leading slash is then removed, leaving "root/data/value". A
        /// null or empty name list lets every element carry its attributes.
        /// </summary>
        internal static string FindXmlNodeFullXPath(XmlNode node, bool getAttributes, 
            List<string> nodesWithAttributes)
        {
            bool filterByNodeName = ((nodesWithAttributes != null) && (nodesWithAttributes.Count > 0));

            // Find ancestors and return the full XPath
            String xpath = String.Empty;
            // Non-element nodes such as text or the document node contribute an empty segment.
            while (node != null)
            {
                string nodeName = node.Name;
                bool getCurrentNodeAttributes = getAttributes;
                if (getCurrentNodeAttributes)
                {
                    if (filterByNodeName && !nodesWithAttributes.Contains(nodeName))
                    {
                        getCurrentNodeAttributes = false;
                    }
                }

                string nodeXPath = GetNodeXPath(node, getCurrentNodeAttributes);
                xpath = string.IsNullOrEmpty(xpath) ?
                    nodeXPath : string.Format("{0}/{1}", nodeXPath, xpath);
                node = node.ParentNode;
            }

            if (xpath.StartsWith("/"))
            {
                xpath = xpath.Substring(1);
            }

            return xpath;
        }

        /// <summary>
        /// Names of elements whose attributes the default path builder writes into segments.
        /// </summary>
        private static readonly List<string> _nodeNameWithAttributes = new List<string>() { "tabPage", "item" };

        private static string GetNodeXPath(XmlNode node, bool getAttributes)
        {
            if (node.NodeType != XmlNodeType.Element)
            {
                return string.Empty;
            }

            string nodeName = node.Name;

            if (!getAttributes)
            {
                return nodeName;
            }

            if (node.Attributes != null && node.Attributes.Count > 0)
            {
                bool first = true;
                nodeName += "[";
                foreach (XmlAttribute att in node.Attributes)
                {
                    if (first)
                    {
                        nodeName = string.Format("{0}@{1}={2}", nodeName, att.Name, att.Value);
                        first = false;
                    }
                    else
                    {
                        nodeName = string.Format("{0} and @{1}={2}", nodeName, att.Name, att.Value);
                    }
                }
                nodeName += "]";

            }

            return nodeName;
        }
        #endregion
    }

    /// <summary>
    /// Inclusive range of integer addresses produced by grouping runs of consecutive values.
    /// </summary>
    internal sealed class AddressGroup
    {
        #region Instance members

        internal int Min { get; private set; }
        internal int Max { get; private set; }

        #endregion

        internal AddressGroup(int min, int max)
        {
            this.Min = min;
            this.Max = max;
        }

        /// <summary>
        /// Lists every address from Min to Max inclusive: (3,5) gives [3, 4, 5] and (7,7) gives
        /// [7]; Min above Max gives an empty list.
        /// </summary>
        internal List<int> GetAddresses()
        {
            if (this.Min > this.Max)
            {
                return new List<int>();
            }

            List<int> addresses = new List<int>(); 
            for (int address = this.Min; address <= this.Max; address++)
            {
                addresses.Add(address);
            }

            return addresses;
        }
    }
}
