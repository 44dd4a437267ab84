/*
 * Builds a tree node from an XML element. The main constructor reads the id (or template_id),
 * text, linkedCategory, image, class, visible, addEnabled, cmpType and fatherId attributes and
 * fills defaults for missing ones. It then recursively builds a child for each "node" element and
 * registers every child by id in the shared dictionary. Child nodes are kept in two places: the
 * ChildNodes model list, and the inherited Nodes collection, which is filled only by AddChildNode
 * and AddChildNodesRecursively and only with visible nodes. Display text comes from
 * GetNodeDescription, which chooses manual, localized or raw text and appends the count in an
 * order that depends on RTL and Arabic script.
 */
namespace CalraVia.BTTree.Model
{
    using CalraVia.BTTree.Localization;
    using CalraVia.Core;
    using CalraVia.Core.Exceptions;
    using CalraVia.GUI.Template.v2.TreeView;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text.RegularExpressions;
    using System.Xml;

    public class BTTreeTreeNode : BTTreeNode
    {
        private const string _bttreeXMLAttributeVisible = "visible";
        private List<BTTreeTreeNode> _childNodes;
        private string _cmpType;
        private string _id;
        private string _imageName;
        private string _imagePath;
        private string _linkedCategory;
        private string _fatherId;
        /// <summary>
        /// -1 means no count; only values above 0 are shown in the text.
        /// </summary>
        private int _count;
        private bool _visible;
        /// <summary>
        /// Text without the count suffix. GetNodeDescription fills it when localizing and returns
        /// it when IsManualText is set.
        /// </summary>
        private string _textWithoutCount = "";
        private bool _addEnabled;
        private bool _isDynamic;
        private bool _isManualText;

        private bool _isRoot;

        private int _rootNodeOrderIndex;

        public int RootNodeOrderIndex
        {
            get
            {
                return _rootNodeOrderIndex;
            }
            set
            {
                _rootNodeOrderIndex = value;
            }
        }

        public int Count
        {
            get
            {
                return _count;
            }
            set
            {
                _count = value;
            }
        }

        public Boolean isLinked
        {
            get
            {
                // True when a non-empty linkedCategory attribute was read; only such nodes may
                // omit the text attribute.
                return !String.IsNullOrEmpty(_linkedCategory);
            }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; }
        }

        public bool AddEnabled
        {
            get { return _addEnabled; }
            set { _addEnabled = value; }
        }

        public string CmpType
        {
            get { return _cmpType; }
            set { _cmpType = value; }
        }

        public List<BTTreeTreeNode> ChildNodes
        {
            get { return _childNodes; }
            set { _childNodes = value; }
        }

        public string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string ImageName
        {
            get { return _imageName; }
            set { _imageName = value; }
        }

        public string ImagePath
        {
            get { return _imagePath; }
            set { _imagePath = value; }
        }

        public string FatherId
        {
            get { return _fatherId; }
            set { _fatherId = value; }
        }

        public bool IsRoot
        {
            get { return _isRoot; }
            set { _isRoot = value; }
        }

        public string TextId { get; set; }

        public string LinkedCategory
        {
            get { return _linkedCategory; }
            set { _linkedCategory = value; }
        }

        public bool IsDynamic
        {
            get { return _isDynamic; }
            set { _isDynamic = value; }
        }

        public bool IsManualText
        {
            get { return _isManualText; }
            set { _isManualText = value; }
        }

        public String TextWithoutCount
        {
            get { return _textWithoutCount; }
            set { _textWithoutCount = value; }
        }

        public String ImageFullPath
        {
            get
            {
                // With no image name the result is null, and with no path it is the bare name.
                // Otherwise the two are joined by Path.Combine, so path "img" and name "a.png"
                // give "img\a.png" on Windows.
                if (String.IsNullOrEmpty(_imageName))
                {
                    return null;
                }
                if (String.IsNullOrEmpty(_imagePath))
                {
                    return _imageName;
                }
                return Path.Combine(_imagePath, _imageName);
            }
        }

        /// <summary>
        /// When true, TextId is treated as a key and passed to Localize.GetString.
        /// </summary>
        internal bool LocalizeTag { get; set; }

        public BTTreeTreeNode()
            : base()
        {
        }

        public BTTreeTreeNode(XmlNode node, Boolean isroot, String imagePath, String nodeClass, String fatherId,
                              bool isDynamic, Dictionary<String, BTTreeTreeNode> dictNodes, bool localize, bool isTemplate, String nodeId)
            : this(node, isroot, imagePath, nodeClass, fatherId, isDynamic, dictNodes, localize, isTemplate, nodeId, false)
        {
        }

        public BTTreeTreeNode(XmlNode node, Boolean isroot, String imagePath, String nodeClass, String fatherId,
                              bool isDynamic, Dictionary<String, BTTreeTreeNode> dictNodes, bool localize, bool isTemplate, String nodeId, bool isManualText)
        {
            _count = -1;
            _fatherId = fatherId;
            _isDynamic = isDynamic;
            // This is set before the text is built at 479. When manual text is used, that first
            // text is empty, because TextWithoutCount still holds its initial "".
            IsManualText = isManualText;
            LocalizeTag = localize;

            // Template elements carry their id in template_id instead of id.
            String att = isTemplate ? "template_id" : "id";

            // A non-empty nodeId overrides the XML attribute; string.Empty means the id is read
            // from the element.
            if (nodeId != string.Empty)
            {
                _id = nodeId;
            }
            else if (node.Attributes[att] != null)
            {
                _id = node.Attributes[att].Value;
            }
            else
            {
                throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), att, node.Name));
            }

            _linkedCategory = string.Empty;
            if (node.Attributes["linkedCategory"] != null)
            {
                _linkedCategory = node.Attributes["linkedCategory"].Value;
            }

            att = "text";
            // The text attribute is required unless linkedCategory is non-empty, in which case the
            // node starts with empty text.
            if (node.Attributes[att] != null)
            {
                TextId = node.Attributes[att].Value;
                // _count is still -1 here, so no suffix is added. Setting Count later does not
                // refresh Text, so GetNodeDescription must be called again.
                Text = GetNodeDescription();
            }
            else if (!String.IsNullOrEmpty(_linkedCategory))
            {
                TextId = String.Empty;
                Text = String.Empty;
            }
            else
            {
                throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), att, node.Name));
            }

            // FillImageList matches this exact name to use the embedded resource image.
            _imageName = "Image.bullet_ball_glass_blue";
            if (node.Attributes["imageName"] != null)
            {
                _imageName = node.Attributes["imageName"].Value;
            }

            // This element's imagePath applies only to itself; children built at 553 receive the
            // imagePath parameter instead.
            if (node.Attributes["imagePath"] != null)
            {
                _imagePath = node.Attributes["imagePath"].Value;
            }
            else
            {
                _imagePath = imagePath;
            }

            _isRoot = isroot;

            // A root always ends with no father here, whatever fatherId was passed.
            if (_isRoot)
            {
                _fatherId = null;
            }

            if (node.Attributes["class"] != null)
            {
                _nodeClass = node.Attributes["class"].Value;
            }
            else
            {
                _nodeClass = nodeClass;
            }

            _visible = true;
            // A missing or unparsable value leaves the node visible; the reset is needed because
            // TryParse writes false into _visible when it fails.
            if (node.Attributes[_bttreeXMLAttributeVisible] != null && !Boolean.TryParse(node.Attributes[_bttreeXMLAttributeVisible].Value, out _visible))
            {
                _visible = true;
            }

            if (node.Attributes["addEnabled"] != null)
            {
                // Unlike visible, an invalid value here makes Boolean.Parse throw FormatException.
                _addEnabled = Boolean.Parse(node.Attributes["addEnabled"].Value);
            }
            else
            {
                _addEnabled = false;
            }

            if (node.Attributes["cmpType"] != null)
            {
                _cmpType = node.Attributes["cmpType"].Value;
            }
            else
            {
                _cmpType = "galvivex";
            }

            if (_childNodes == null)
            {
                _childNodes = new List<BTTreeTreeNode>();
            }

            // Only direct child elements named "node" are read. Each child gets this node's id as
            // father, inherits isDynamic, imagePath, nodeClass and localize from the parameters,
            // and reads a plain "id". Children register themselves in dictNodes, so a duplicate id
            // throws; the caller registers this node itself.
            foreach (XmlNode child in node.SelectNodes("node"))
            {
                BTTreeTreeNode childNode = new
                    BTTreeTreeNode(child, false, imagePath, nodeClass, _id, _isDynamic, dictNodes, localize);
                _childNodes.Add(childNode);
                dictNodes.Add(childNode.Id, childNode);
            }

            // This runs after the children are built, so a fatherId attribute moves only this
            // node, and it can give even a dynamic root a father.
            if (_isDynamic && !isTemplate)
            {
                att = "fatherId";
                if (node.Attributes[att] != null)
                {
                    _fatherId = node.Attributes[att].Value;
                }
            }
        }

        /// <summary>
        /// Chains to the main constructor with no explicit id, not as a template, and without
        /// manual text.
        /// </summary>
        public BTTreeTreeNode(XmlNode node, Boolean isroot, String imagePath, String nodeClass, String fatherId,
                              bool isDynamic, Dictionary<String, BTTreeTreeNode> dictNodes, bool localize)
            : this(node, isroot, imagePath, nodeClass, fatherId, isDynamic, dictNodes, localize, false, string.Empty, false)
        {
        }

        public BTTreeTreeNode(XmlNode node, Boolean isroot, String imagePath, String nodeClass, Boolean isDynamic,
                              Dictionary<String, BTTreeTreeNode> dictNodes, bool localize)
            : this(node, isroot, imagePath, nodeClass, null, isDynamic, dictNodes, localize)
        {
        }

        public BTTreeTreeNode(XmlNode node, Boolean isroot, String imagePath, String nodeClass,
                              Dictionary<String, BTTreeTreeNode> dictNodes, bool localize)
            : this(node, isroot, imagePath, nodeClass, null, false, dictNodes, localize)
        {
        }

        /// <summary>
        /// Example: with text "Orders" and count 1234 in a left-to-right culture, the result is
        /// "Orders (1,234)", with grouping taken from the current culture's N0 format. In an RTL
        /// language the number follows Arabic text directly and precedes non-Arabic text, with no
        /// brackets or space. Localizing also stores the bare text in TextWithoutCount.
        /// </summary>
        internal String GetNodeDescription()
        {
            var value = TextId;

            if (IsManualText)
            {
                value = TextWithoutCount;
            }
            else if (LocalizeTag)
            {
                value = Localize.GetString(TextId);
                TextWithoutCount = value;
            }

            if (_count > 0)
            {
                String fullText;

                if (Localize.IsRtlLanguage())
                {
                    if (HasArabicCharacters(value))
                    {
                        fullText = String.Format("{0}{1:N0}", value, _count);                        
                    }
                    else
                    {
                        fullText = String.Format("{1:N0}{0}", value, _count);
                    }
                }                
                else
                {
                    fullText = String.Format("{0} ({1:N0})", value, _count);
                }

                return fullText;
            }
            return value;
        }

        private bool HasArabicCharacters(string text)
        {
            // The ranges cover the Arabic and Arabic Supplement blocks and parts of the Arabic
            // Presentation Forms blocks; the Regex is built anew on each call.
            Regex arabicRegex = new Regex("[\u0600-\u06FF]|[\u0750-\u077F]|[\uFB50-\uFC3F]|[\uFE70-\uFEFC]");           
            var isMatch = arabicRegex.IsMatch(text);
            return isMatch;
        }

        internal void AddChildNode(BTTreeTreeNode child)
        {
            // Invisible children are skipped without notice.
            if (!child.Visible) return;
            // Name gets the Id, and both image keys get ImageName, so they match the keys
            // FillImageList stores in the collection's ImageList.
            child.Name = child.Id;
            child.ImageKey = child.ImageName;
            child.SelectedImageKey = child.ImageName;

            Nodes.Add(child);
        }

        internal void AddChildNodesRecursively(List<BTTreeTreeNode> list)
        {
            foreach (var child in list)
            {
                // Skipping an invisible child here also skips its whole subtree, because the
                // recursion below is never reached for it.
                if (!child.Visible)
                {
                    continue;
                }
                AddChildNode(child);
                child.AddChildNodesRecursively(child.ChildNodes);
            }
        }
    }
}
