using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Gui;
using CalraVia.BTTree.Localization;
using CalraVia.BTTree.Model;
using CalraVia.BTTree.Parser;
using CalraVia.Core.CIAR;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.Template.v2.TreeView;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;

namespace CalraVia.BTTree.Manager
{
    public class BTTreeManager : SDCComponent, 
                                 IManageValidationResult, 
                                 IFilterable, 
                                 ILinkable,
                                 ILanguageChangeable,
                                 IStyle
    {
        #region Constructors and Destructors

        public BTTreeManager(
            String applicationName,
            SDCComponentConfiguration configuration,
            String language,
            String basePath,
            String exchangeFolder,
            Boolean textId,
            BTThemeParser themeParser,
            Logger logger,
            Core.Resources.TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, exchangeFolder, textId, themeParser, logger, callerResourceManager)
        {
            BTTreeUtility.ThemeParser = ThemeParser;

            Localize.Master = callerResourceManager;
            Localize.CreateResourceManager(Language);
            ((Core.Resources.BTResourceManager)Localize.BttreeResourceManager).TextID = TextId;
            Localize.LanguageCode = Language;

            String path = System.IO.Path.Combine(BasePath, Configuration.Attributes[_confFileAttributeName]);
            if (!System.IO.File.Exists(path))
                throw new BTException(
                    String.Format(
                        Localize.BttreeResourceManager.GetString("err.xmlNotPresent"),
                        path));

            try
            {
                this._configurationXml = new XmlDocument();
                this._configurationXml.Load(path);
            }
            catch
            {
                throw new BTException(String.Format(Localize.GetString("err.xmlNotValid"), path));
            }

            _callerId = String.Format("{0}_{1}", "BTTree", new Random().Next());


        }

        #endregion


        #region Events

        private void AssignEventHandlers()
        {

            if (_bttreeInst == null) return;
            _bttreeInst.NodeSelected += BTTreeNodeSelected;

        }

        private void UnAssignEventHandlers()
        {
            if (_bttreeInst == null) return;
            _bttreeInst.NodeSelected -= BTTreeNodeSelected;
        }

        #endregion

        #region Implementation

        /// <summary>
        /// This method inits root node parameters
        /// Root node contains attributes such as imageRoot or filterable
        /// </summary>
        /// <param name="rootNode"></param>
        /// <param name="isFilterable"></param>
        private void InitRootNodeParameters(XmlNode rootNode, out Boolean isFilterable)
        {
            _tag = rootNode.GetAttributeValueFromXMLNode<String>("tag", BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE);
            _class = rootNode.GetAttributeValueFromXMLNode<String>("class", BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE);
            _version = rootNode.GetAttributeValueFromXMLNode<String>("version", "");

            _applyCounting = rootNode.GetAttributeValueFromXMLNode<bool>("applyCounting", false);
            _applyStyle = rootNode.GetAttributeValueFromXMLNode<bool>("applyStyle", false);
            _localizeTag = rootNode.GetAttributeValueFromXMLNode<bool>("localize", true);

            String imageRootFromXml = rootNode.GetAttributeValueFromXMLNode(BTTREE_XML_ATTRIBUTE_IMAGEROOT, (String)null);
            _imageRoot = imageRootFromXml == null ? BasePath : System.IO.Path.Combine(BasePath, imageRootFromXml);

            isFilterable = rootNode.GetAttributeValueFromXMLNode(BTTREE_XML_ATTRIBUTE_ISFILTERABLE, false);
        }

        /// <summary>
        /// method that handles click over node
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BTTreeNodeSelected(object sender, TreeViewEventArgs e)
        {
            if (_muteSelecting) return;

            _selectedNode = e.Node as BTTreeTreeNode;

            if (_selectedNode == null) return;
            RaiseNodeSelectedEvent(_selectedNode);
        }

        /// <summary>
        /// method that raises remove event
        /// </summary>
        /// <param name="nodeId"></param>
        private void RaiseAckRemovedEvent(string nodeId)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("nodeId", nodeId);
            RaiseEvent("AckRemoveNode", parameters);
        }

        /// <summary>
        /// method that raises node click event
        /// </summary>
        /// <param name="selectedNode"></param>
        private void RaiseNodeSelectedEvent(BTTreeTreeNode selectedNode)
        {
            Dictionary<String, object> parameters = new Dictionary<string, object>();
            parameters.Add("selectedNode", selectedNode.Id);
            if (selectedNode.CmpType != String.Empty)
                parameters.Add("cmpType", selectedNode.CmpType);

            RaiseEvent("NodeClicked", parameters);
        }

        /// <summary>
        /// this method raises event if text for a node is changed,
        /// in order to allow other components to change their text,
        /// if they are bound to BTTree
        /// </summary>
        /// <param name="category"></param>
        /// <param name="value"></param>
        private void RaiseLinkedNodeTextChangedEvent(string category, string value)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("category", category);
            parameters.Add("value", value);

            RaiseEvent("LinkedNodeTextChanged", parameters);
        }

        
        // PLEASE DON'T CHANGE! THIS METHOD IS CALLED EXTERNALLY
        [Obsolete]
        public void ParametersManager_PropertyModified(String nodeId, String linkedToNode, String nodeValue)
        {
            PropertyModified(nodeId, linkedToNode, nodeValue);
        }
        /// <summary>
        /// Modifica del nodo del tree nel caso in cui cambia il valore del parametro.
        /// Usato solo se c'è un pannello oggetto associato
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="linkedToNode"></param>
        /// <param name="nodeValue"></param>
        public void PropertyModified(String nodeId, String linkedToNode, String nodeValue)
        {
            if (_applyStyle)
                SetNodeStyleModified(nodeId);

            if (!string.IsNullOrEmpty(linkedToNode))
                SetTextNodeWithText(nodeId, nodeValue);
        }

        /// <summary>
        /// This method changes style of the node to "modified"
        /// </summary>
        /// <param name="nodeId"></param>
        private void SetNodeStyleModified(string nodeId)
        {
            BTTreeNode node = _nodeColletion.GetNode(nodeId);
            node.NodeClass = "NodeModified";

            SafeApplyTheme();
        }

        #region Counting




        /// <summary>
        /// Changes dynamic node counting
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="count"></param>
        /// <param name="isModified"></param>
        public void ChangeDynamicNodeCount(String nodeId, int count, Boolean isModified)
        {
            if (_applyCounting == false)
                return;

            if (_applyStyle == true)
                if (isModified)
                    SetNodeStyleModified(nodeId);

            SetTextNodeWithCounting(nodeId, count);
        }

        /// <summary>
        /// This method changes text for a node by adding count number
        /// Usually called by CISC
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="count"></param>
        internal void SetTextNodeWithCounting(String nodeId, int count)
        {
            BTTreeTreeNode node = this._nodeColletion.GetNode(nodeId);
            if (node != null)
            {
                node.Count = count;
                this._bttreeInst.SetTextNode(node);
            }
        }

        #endregion


        #region Style

        /// <summary>
        /// This method creates FontStyle based on values set
        /// </summary>
        /// <param name="bold"></param>
        /// <param name="italic"></param>
        /// <param name="underline"></param>
        /// <returns></returns>
        private FontStyle CreateFontStyle(bool bold, bool italic, bool underline)
        {
            FontStyle fStyle = FontStyle.Regular;

            if (bold)
                fStyle |= FontStyle.Bold;

            if (italic)
                fStyle |= FontStyle.Italic;

            if (underline)
                fStyle |= FontStyle.Underline;

            return fStyle;
        }

        #endregion

        /// <summary>
        /// This method sets mapping between category name and id of nodes, that represents category
        /// Mapping is given in text file in a following format (csv) :
        /// category name, nodeId1, nodeId2, nodeIdN
        /// 
        /// Category names can be accessed form:
        /// BaseParameters. ...
        /// 
        /// NodeIDs can be accessed from xml, that provides tree configuration
        /// 
        /// </summary>
        /// <param name="htLeafNodeIDs"></param>
        public void SetLeafNodeIdsMapping(Hashtable htLeafNodeIDs)
        {
            _htLeafNodeIDs = htLeafNodeIDs;
        }

        /// <summary>
        /// this method selects node based on it's reference
        /// </summary>
        /// <param name="selectedNode"></param>
        public void SelectNode(BTTreeTreeNode selectedNode)
        {
            _selectedNode = selectedNode;
            _bttreeInst.SelectNode(selectedNode);
        }

        public void SelectNode()
        {
            SelectNode(_selectedNode);
        }


        /// <summary>
        /// this method sets text node with text, by nodeId
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="nodeText"></param>
        public void SetTextNodeWithText(String nodeId, String nodeText)
        {
            BTTreeTreeNode treeNode = _nodeColletion.GetNode(nodeId);
            if (treeNode != null)
            {
                _bttreeInst.SetTextNodeWithText(treeNode, nodeText);

                //notifying subscribers that text has been changed
                if (! string.IsNullOrEmpty(treeNode.LinkedCategory))
                    RaiseLinkedNodeTextChangedEvent(treeNode.LinkedCategory, nodeText);
            }
        }

        /// <summary>
        /// this method selects node from Select method,
        /// and sets internal flag to perform selection
        /// without raising events
        /// </summary>
        /// <param name="selectedNode"></param>
        /// <param name="raiseEvents"></param>
        public void SetSelectedNode(String selectedNode, bool raiseEvents)
        {
            _muteSelecting = !raiseEvents;

            SelectNode(_nodeColletion.GetNode(selectedNode));

            _muteSelecting = false;
        }

        /// <summary>
        /// this method resets node to it's default style
        /// </summary>
        public void ResetNodeStyleToDefault()
        {
            List<BTTreeTreeNode> nodes = this._nodeColletion.GetRowListOfNodes();

            int count = 0;
            String desc;
            foreach (BTTreeTreeNode node in nodes)
            {
                //check if node is in first level / is last element
                count++;

                if (node.NodeClass != BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE)
                {
                    node.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;

                    SafeApplyThemeToBTTreeNode(node, (count == 0 || count == nodes.Count));
                }

                // avoid text reset on linked object 
                if (!node.isLinked)
                {
                    desc = node.GetNodeDescription();
                    if (!node.Text.Equals(desc))
                    {
                        node.Text = desc;
                    }
                }

            }
        }

        #endregion


        #region IStyle Members

        /// <summary>
        /// Normalizes background color of all texts
        /// </summary>
        public void ResetStyleToDefault()
        {
            ResetNodeStyleToDefault();
        }

        /// <summary>
        /// This method sets node validity
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="valid"></param>
        public void SetNodeValid(String nodeId, Boolean valid)
        {
            BTTreeNode node = this._nodeColletion.GetNode(nodeId);
            if (valid == false)
            {
                node.NodeClass = "NodeNotValid";
            }
            else
            {
                node.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;
            }

            SafeApplyTheme();
        }

        /// <summary>
        /// This method sets font color. If not reset, returns list of affected nodes
        /// </summary>
        /// <param name="c"></param>
        /// <param name="nodeIds"></param>
        public bool SetFontColor(String nodeId, Color c, bool extendToChild)
        {
            List<BTTreeTreeNode> tmp = _nodeColletion.GetAffectedNodes(nodeId, extendToChild);
            return _bttreeInst.SetFontColor(tmp, c);
        }

        /// <summary>
        /// Sets fonts style, creates FontStyle obj and calls appropriate method
        /// </summary>
        /// <param name="bold"></param>
        /// <param name="italic"></param>
        /// <param name="underline"></param>
        /// <param name="nodeIds"></param>
        /// <param name="extendToChild"></param>
        public bool SetFontStyle(String nodeId, bool bold, bool italic, bool underline, bool extendToChild)
        {
            List<BTTreeTreeNode> tmp = _nodeColletion.GetAffectedNodes(nodeId, extendToChild);
            return _bttreeInst.SetFontStyle(tmp, CreateFontStyle(bold, italic, underline));
        }

        /// <summary>
        /// Sets font size
        /// </summary>
        /// <param name="size"></param>
        /// <param name="nodeIds"></param>
        /// <param name="extendToChild"></param>
        public bool SetFontSize(String nodeId, float size, bool extendToChild)
        {
            List<BTTreeTreeNode> tmp = _nodeColletion.GetAffectedNodes(nodeId, extendToChild);
            return _bttreeInst.SetFontSize(tmp, size);
        }

        #endregion


        /// <summary>
        /// Removes the node with the given id from the tree view
        /// </summary>
        /// <param name="nodeId"></param>
        /// <returns></returns>
        public bool RemoveNode(string nodeId)
        {
            BTTreeTreeNode rsc = _nodeColletion.GetNode(nodeId);
            return _bttreeInst.RemoveNode(rsc);
        }



        /// <summary>
        /// This method filters items based on GUIItemStatus input param
        /// Filtering is performed based on visibility
        /// </summary>
        /// <param name="nodesStatus"></param>
        /// <returns></returns>
        public bool SetNodesStatus(List<GUIItemStatus> nodesStatus)
        {
            //should deselect current node if it's not visible
            Boolean selectedNodeIsChanged = false;

            _nodeColletion.UpdateNodeStatus(nodesStatus);

            if (_selectedNode == null || !_selectedNode.Visible)
            {
                _selectedNode = _nodeColletion.GetFirstVisibleRootNode();
                selectedNodeIsChanged = true;
            }

            if (_selectedNode == null)
            {
                MessageBox.Show(null,
                                Localize.GetString("noNodeSelected"),
                                Localize.GetString("noNodeSelected.Caption"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation);
                return false;
            }

            return selectedNodeIsChanged;
        }

        public override void Dispose()
        {
            SafeDispose();
        }

        #region Safety methods


        private delegate void SafeDisposeCallback();

        private void SafeDispose()
        {
            if (_bttreeInst.InvokeRequired)
            {
                SafeDisposeCallback d = new SafeDisposeCallback(SafeDispose);
                _bttreeInst.Invoke(d, new object[] { });
                return;
            }

            try
            {
                BTUtil.SafeDisposeImages(_callerId);
            }
            catch { }

            try
            {
                //Images is the generated class from resx
                global::BTTree.Images.ResourceManager.ReleaseAllResources();
            }
            catch { }

            try
            {
                UnAssignEventHandlers();
            }
            catch { }

            try
            {
                if (_bttreeInst != null)
                {
                    _bttreeInst.UnInit();
                    _bttreeInst = null;
                }
            }
            catch { }
        }

        // Using a delegate fixes the following error on InitializeComponent():
        // "control treeView1 accessed from a thread other than the thread it was created on"
        // An alternative would be to add checking and set to the UserControl
        // for every public method that accesses _bttreeInt.
        private delegate void SafeApplyThemeCallback();

        /// <summary>
        /// This method applies theme safely (works whether called from control thread or not)
        /// default parameter : updateTreeView = true;
        /// </summary>
        internal void SafeApplyTheme()
        {
            if (_bttreeInst.InvokeRequired)
            {
                SafeApplyThemeCallback d = new SafeApplyThemeCallback(SafeApplyTheme);
                _bttreeInst.Invoke(d, new object[] { });
            }
            else
            {
                BTTreeUtility.ApplyTheme(_bttreeInst.GetTreeView);
            }
        }

        private delegate void SafeApplyThemeToBTTreeNodeCallback(BTTreeTreeNode node);

        private delegate void SafeApplyThemeToBTTreeNodeWithUpdateCallback(BTTreeTreeNode node, bool updateUI);

        /// <summary>
        /// This method applies theme to node safely (works whether called from control thread or not)
        /// </summary>
        /// <param name="node"></param>
        internal void SafeApplyThemeToBTTreeNode(BTTreeTreeNode node)
        {
            SafeApplyThemeToBTTreeNode(node, true);
        }

        /// <summary>
        /// This method applies theme to node safely (works whether called from control thread or not)
        /// </summary>
        /// <param name="node"></param>
        internal void SafeApplyThemeToBTTreeNode(BTTreeTreeNode node, bool updateTreeUI)
        {
            if (_bttreeInst.InvokeRequired)
            {
                SafeApplyThemeToBTTreeNodeWithUpdateCallback d = new SafeApplyThemeToBTTreeNodeWithUpdateCallback(SafeApplyThemeToBTTreeNode);
                _bttreeInst.Invoke(d, new object[] { node, updateTreeUI });
            }
            else
            {
                BTTreeUtility.ApplyThemeToBTTreeNode(node, updateTreeUI);
            }
        }

        #endregion

        #region Properties

        internal BTTreeNodeCollection NodeCollection
        {
            get { return _nodeColletion; }
            set { _nodeColletion = value; }
        }


        /// <summary>
        /// Access to UserControl
        /// </summary>
        public override UserControl TheControl
        {
            get { return _bttreeInst; }
        }

        #endregion

        #region Member variables

        private const string _confFileAttributeName = "xmlfilename";
        private String _imageRoot = String.Empty;

        private readonly String _callerId = String.Empty;
        private readonly XmlDocument _configurationXml;

        private BTTreeTreeNode _selectedNode;
        private Gui.BTTree _bttreeInst;
        private BTTreeNodeCollection _nodeColletion;
        private BTTreeNodeCollection _templateCollection;

        private Boolean _muteSelecting = false;

        private String _tag = String.Empty;
        private bool _localizeTag;
        private String _class = String.Empty;
        private String _version = String.Empty;
        private Hashtable _htLeafNodeIDs = new Hashtable();

        private bool _applyCounting;
        private bool _applyStyle;

        private const String BTTREE_XML_ATTRIBUTE_IMAGEROOT = "imageRoot";
        private const String BTTREE_XML_ATTRIBUTE_ISFILTERABLE = "filterable";
        private const bool BTTREE_XML_ATTRIBUTE_APPLYCOUNTING_DEFAULT_VALUE = false;
        private const bool BTTREE_XML_ATTRIBUTE_APPLYSTYLE_DEFAULT_VALUE = false;
        private const String BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE = "bttree";
        private const string BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE = "Default";

        private Boolean _filterable = false;

        private int _updGraphicBlocks;

        #endregion

        #region IValidation Members

        /// <summary>
        /// Recives an Exception and collect it for the incolem ErrorCollectedEvent event.
        /// </summary>
        /// <param name="ex">An exception object.</param>
        private void CollectException(Exception ex)
        {
            RaiseErrorCollectedEvent(this, ex);
        }

        /// <summary>
        /// this method updates model based on validityGroup given
        /// </summary>
        /// <param name="prjValidityGroup"></param>
        private void UpdateModel(ProjectValidityGroup prjValidityGroup)
        {
            _nodeColletion.SetClassToAllNodes("NodeValid");

            int[] arrayOfIds = new int[] { Id, (int)ComponentIdRangesCIAR.COMMON_TAG_COMPONENT_ID_RANGE_START };
            List<ProjectValidity> listOfProjectsValidity = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, arrayOfIds);


            List<ValidityItem> warningItems = ProjectValidityUtility.GetValidityItemBySeverity(listOfProjectsValidity, Severity.MEDIUM);
            List<ValidityItem> errorItems = ProjectValidityUtility.GetValidityItemBySeverity(listOfProjectsValidity, Severity.HIGH);
            List<ValidityItem> ciarErrorItems = ProjectValidityUtility.GetValidityItemBySeverity(listOfProjectsValidity, Severity.CRITICAL);

            SetNodesClassFromValidityItemList(warningItems, "NodeWarning");
            SetNodesClassFromValidityItemList(errorItems, "NodeNotValid");
            SetNodesClassFromValidityItemList(ciarErrorItems, "NodeNotValid");

        }


        private void AddNodesDynamically(List<string> nodeIds, List<String> fatherIds, List<string> templateIds, List<String> nodeDesc)
        {

            int numberOfNodes = nodeIds.Count;
            if (fatherIds.Count != numberOfNodes || templateIds.Count != numberOfNodes || (nodeDesc != null && nodeDesc.Count != numberOfNodes))
            {
                throw new BTException(Localize.GetString("err.addNodeNumberNodes"));
            }

            for (int i = 0; i < nodeIds.Count; i++)
            {
                string id = nodeIds[i];
                string fatherId = fatherIds[i];
                string templateId = templateIds[i];
                if (nodeDesc == null)
                {
                    AddNodesDynamically(id, fatherId, templateId);
                }
                else
                {
                    AddNodesDynamically(id, fatherId, templateId, nodeDesc[i]);
                }
            }
        }

        #endregion

        private void AddNodesDynamically(string nodeId, string fatherId, string templateId)
        {
            AddNodesDynamically(nodeId, fatherId, templateId, null);
        }

        private void AddNodesDynamically(string nodeId, string fatherId, string templateId, string desc)
        {
            if (String.IsNullOrEmpty(fatherId))
            {
                fatherId = "1";
            }

            XmlNode templateNode = XMLConfParser.GetTemplateNode(this._configurationXml, templateId);
            if (templateNode == null)
            {
                throw new BTException(
                    String.Format(
                        Localize.GetString("err.xmlTemplateNotPresent"),
                        templateId));
            }

            BTTreeTreeNode newChild = new BTTreeTreeNode(
                templateNode,
                false,
                this._imageRoot,
                this._class,
                fatherId,
                true,
                this._nodeColletion.DictNodes,
                this._localizeTag,
                true,
                nodeId,
                desc != null
                );



            BTTreeTreeNode fatherNode = _nodeColletion.GetNode(fatherId);
            if (fatherNode.AddEnabled == false)
            {
                throw new BTException(Localize.GetString("err.addChildNodeDisabled"));
            }


            if (fatherNode.ChildNodes == null)
            {
                //fatherNode.ChildNodes will be always initialized
                fatherNode.ChildNodes = new List<BTTreeTreeNode>();
            }

            _nodeColletion.AddNode(newChild);

            //refreshing image list

            _nodeColletion.FillImageList(_callerId);

            fatherNode.ChildNodes.Add(newChild);

            if (desc != null)
            {
                SetTextNodeWithText(nodeId, desc);
            }

        }

        #region Remove Nodes

        /// <summary>
        /// Method removes node and refreshes GUI
        /// a node can be removed only if one of the ancestors
        /// has AddEnabled == true.
        /// Before CIAR implementation, only fathers could be deleted.
        /// Left node can't be removed
        /// </summary>
        /// <param name="nodeId"></param>
        private void RemoveNodeDynamically(string nodeId)
        {
            RemoveNodeDynamically(nodeId, true);
        }

        private void RemoveNodeDynamically(string nodeId, bool removeChildren)
        {

            //get node instance
            BTTreeTreeNode nodeInstance = _nodeColletion.GetNode(nodeId);
            if (nodeInstance == null)
                throw new BTException(Localize.GetString("err.removeChildNotFound"));


            //get node instance of father
            BTTreeTreeNode parentInstance = _nodeColletion.GetNode(nodeInstance.FatherId);


            if (removeChildren)
            {
                //delete child nodes
                for (int i = (nodeInstance.ChildNodes.Count - 1); i >= 0; i--)
                {
                    RemoveNodeDynamically(nodeInstance.ChildNodes[i].Id);
                }
            }

            //in node insance is present check if it has children
            if (parentInstance != null)
            {
                if (parentInstance.AddEnabled == false)
                    throw new BTException(Localize.GetString("err.removeChildDisabled"));


                Boolean found = false;

                //searching all children to find node with this id
                foreach (BTTreeTreeNode child in parentInstance.ChildNodes)
                {
                    if (child.Id == nodeInstance.Id)
                    {
                        parentInstance.ChildNodes.Remove(child);
                        found = true;
                        break;
                    }
                }

                if (found == false)
                    throw new BTException(Localize.GetString("err.removeChildChildNotFound"));

            }

            _nodeColletion.RemoveNode(nodeId);
        }


        #endregion

        #region Private methods

        /// <summary>
        /// This method safely sets nodes to given class
        /// UI is not updated
        /// </summary>
        /// <param name="validityItemList"></param>
        /// <param name="newClass"></param>
        private void SetNodesClassFromValidityItemList(List<ValidityItem> validityItemList, string newClass)
        {
            validityItemList.ForEach
                (
                //settings class
                delegate (ValidityItem item)
                {
                    string leafNodeId = item.Leaf;

                    //if hashtable contains leaf that we are looking for
                    if (_htLeafNodeIDs.ContainsKey(leafNodeId))
                    {
                        //getting list of node ids mapped to this leaf
                        List<String> listOfNodeIds = _htLeafNodeIDs[leafNodeId] as List<String>;
                        if (listOfNodeIds != null && listOfNodeIds.Count > 0)
                        {
                            //for each node id, change class
                            BTTreeTreeNode node;
                            foreach (string nodeId in listOfNodeIds)
                            {
                                node = _nodeColletion.GetNode(nodeId);
                                node.NodeClass = newClass;
                            }
                        }
                    }
                }
                );
        }

        #endregion

        #region IFilterable Members

        public bool IsFilterable()
        {
            return _filterable;
        }

        public void SetFilterable(bool filterable)
        {
            _filterable = filterable;
        }

        public bool Filter(List<GUIItemStatus> itemStatus)
        {
            return SetNodesStatus(itemStatus);
        }
        #endregion

        #region ILanguageChangeable Members

        public void ChangeLanguage(string langCode, Core.Resources.TxtResourceManager newMasterRes)
        {
            bool isRtlChanged = BTUtil.IsRtlChanged(Localize.LanguageCode, langCode);

            Localize.LanguageCode = langCode;
            Localize.Master = newMasterRes;
            Localize.CreateResourceManager(langCode);

            _bttreeInst.BeginUpdate();
            List<BTTreeTreeNode> rowListOfNodes = _nodeColletion.GetRowListOfNodes();

            foreach (BTTreeTreeNode node in rowListOfNodes)
            {
                if (!node.isLinked)
                    _bttreeInst.SetTextNode(node);
            }
            _bttreeInst.EndUpdate();

            if (isRtlChanged && ThemeParser != null && TheControl != null)
            {
                ThemeParser.ApplyTheme(TheControl);
            }
        }

        #endregion

        #region ILinkable Members

        public int? GetLinkedComponentId()
        {
            int? result = null;
            int tmp;
            if (this.Configuration.Attributes["linkedTo"] != null && Int32.TryParse(this.Configuration.Attributes["linkedTo"], out tmp))
            {
                result = tmp;
            }
            return result;
        }

        #endregion

        #region IManageValidationResult Members

        /// <summary>
        /// Returns the data to the component that ask for validity;
        /// </summary>
        /// <returns>A generic data from the current component</returns>
        /// <remarks>
        ///	This method CAN be handled avoiding the component to implement the 
        ///	IManageValidationResult interface.
        /// </remarks>
        public object GetData()
        {
            return null;
        }

        /// <summary>
        /// Returns the data to the component that ask for validity;
        /// </summary>
        /// <returns>A generic data from the current component</returns>
        /// <remarks>
        ///	This method CAN be handled avoiding the component to implement the 
        ///	IManageValidationResult interface.
        /// </remarks>
        public void SetData(object data)
        {
            if (!(data is Hashtable))
                return;

            Hashtable htPar = data as Hashtable;
            this.SetLeafNodeIdsMapping(htPar);


        }


        #region IFocusable Members

        public void SetSelectedObject(object obj)
        {
            if (!(obj is string))
                return;

            this.SetSelectedNode(obj as string, false);
        }

        #endregion

        #region IHasValidityPanel Members

        public object ValidityItemDoubleClicked(ValidityItem item)
        {
            return null;
        }


        #endregion

        /// <summary>
        /// This method proceeds with validation result given by CIAR component
        /// </summary>
        /// <param name="projectValidityGroup"></param>
        /// <param name="updateGraphic"></param>
        public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic)
        {

            UpdateModel(projectValidityGroup);

            if (updateGraphic)
                SafeApplyTheme();
        }

        #endregion


        /// <summary>
        /// This method reloads data and reapplies style
        /// </summary>
        public override void Redraw()
        {
            base.Redraw();

            SafeApplyTheme();
        }

        #region IIncomingEventHandler Members

        public override object ManageEvent(String eventType, Dictionary<string, object> parameters)
        {
            try
            {
                switch (eventType)
                {
                    case "PropertyModified":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            string linkedToNode = (string)parameters["linkedToNode"];
                            string nodeValue = (string)parameters["nodeValue"];
                            PropertyModified(nodeId, linkedToNode, nodeValue);
                        }
                        break;
                    case "LinkedPropertyChanged":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            string nodeValue = (string)parameters["nodeValue"];

                            //Setting manual text to true
                            this._nodeColletion.GetNode(nodeId).IsManualText = true;
                            SetTextNodeWithText(nodeId, nodeValue);
                        }
                        break;
                    case "DynamicNodeCountChanged":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            int count = (int)parameters["count"];
                            bool isModified = (bool)parameters["isModified"];
                            ChangeDynamicNodeCount(nodeId, count, isModified);
                        }

                        break;
                    case "AddNode":
                        //adding nodes
                        {
                            List<string> ids = (List<string>)parameters["newNodeIds"];
                            List<string> parentNodeIds = (List<string>)parameters["fatherNodeIds"];
                            List<string> templIds = (List<string>)parameters["newNodeTemplateIds"];
                            List<string> descList = null;
                            if (parameters.ContainsKey("nodeDescriptions"))
                                descList = (List<string>)parameters["nodeDescriptions"];

                            this._bttreeInst.Hide();
                            try
                            {
                                AddNodesDynamically(ids, parentNodeIds, templIds, descList);
                            }
                            finally
                            {
                                this._bttreeInst.Show();
                            }
                        }
                        break;
                    case "RemoveNode":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            RemoveNodeDynamically(nodeId);
                            RaiseAckRemovedEvent(nodeId);
                        }
                        break;
                    case "LabelRefresh":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            string newLabel = (string)parameters["newLabel"];

                            //Setting manual text to true, otherwise language change events
                            //will revert to old value
                            this._nodeColletion.GetNode(nodeId).IsManualText = true;
                            SetTextNodeWithText(nodeId, newLabel);
                        }
                        break;
                    case "Show":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            bool wasVisible = this._nodeColletion.GetNode(nodeId).Visible;
                            this._nodeColletion.GetNode(nodeId).Visible = true;
                            if (!wasVisible)
                                Draw(false);
                        }
                        break;
                    case "Hide":
                        {
                            string nodeId = (string)parameters["nodeId"];
                            bool wasVisible = this._nodeColletion.GetNode(nodeId).Visible;
                            this._nodeColletion.GetNode(nodeId).Visible = false;
                            if (wasVisible)
                                Draw(false);
                        }
                        break;
                    case "DisableGraphicUpd":
                        this._updGraphicBlocks++;
                        break;
                    case "EnableGraphicUpd":
                        if (this._updGraphicBlocks > 0)
                            this._updGraphicBlocks--;
                        Draw(false);
                        break;
                }
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    CollectException(ex);
                else
                {
                    CollectException(new BTException(ex.Message));
                }
            }

            return null;
        }

        /// <summary>
        /// This method first deleted dynamically created nodes
        /// and calls redraw
        /// </summary>
        public override void ResetProjectData()
        {
            ClearDynamicNodesSafely();

            Draw(false);
        }

        #endregion

        #region Manage ciar events :
        /// <summary>
        /// Select first root node
        /// </summary>
        public override void AfterAllComponentsDrawn()
        {
            base.AfterAllComponentsDrawn();
            //Select first root node
            this.SelectNode(_nodeColletion.GetFirstVisibleRootNode());
            this._bttreeInst.EnsureTopVisible();
        }
        #endregion Fine Manage ciar events :


        /// <summary>
        /// Method removes all nodes dynamically added
        /// </summary>
        private void ClearDynamicNodesSafely()
        {
            //Remove nodes in the safe way

            List<BTTreeTreeNode> dynamicNodes = GetAllDynamicNodes();

            //reverse removal of node child nodes
            for (int i = (dynamicNodes.Count - 1); i >= 0; i--)
            {
                RemoveNodeDynamically(dynamicNodes[i].Id, false);
            }
        }


        private List<BTTreeTreeNode> GetAllDynamicNodes()
        {
            return NodeCollection.GetDynamicNodes();
        }

        public override void Init()
        {
            this._muteSelecting = false;

            XmlNode xmlTreeNode = _configurationXml.SelectSingleNode(BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE);
            Boolean isFilterable;
            InitRootNodeParameters(xmlTreeNode, out isFilterable);
            SetFilterable(isFilterable);


            //Draw the news tree to the old nodeCollectionContainer, if any.
            this.NodeCollection = XMLConfParser.ParseConfXmlNodes(
                                                    this._configurationXml,
                                                    this._callerId,
                                                    _imageRoot,
                                                    _class,
                                                    _localizeTag);



            this._templateCollection = XMLConfParser.ParseConfXmlTemplates(
                                                    this._configurationXml,
                                                    this._callerId,
                                                    _imageRoot,
                                                    _class,
                                                    _localizeTag);


            _updGraphicBlocks = 0;


            #region Initializing GUI
            this._bttreeInst = new Gui.BTTree();
            this._bttreeInst.InitComponent();
            AssignEventHandlers();
            #endregion

            // set tag name
            _bttreeInst.SetTreeviewTag(this._tag);
        }

        public override void Draw()
        {
            Draw(true);
        }

        public void Draw(bool raiseEvent)
        {
            if (this._updGraphicBlocks > 0)
                return;

            _bttreeInst.BeginUpdate();
            this._bttreeInst.SetImageList(this.NodeCollection.ImageList);
            _muteSelecting = true;
            this.NodeCollection.ClearAllNodes();
            _bttreeInst.ClearNodes();
            this._bttreeInst.AddNodesToTreeView(this.NodeCollection);
            this._bttreeInst.ExpandAll(); // must be after AddNodesToTreeView because now is vertical, can be improved in this method
            _muteSelecting = false;

            if (this._selectedNode != null)
            {
                this.SetSelectedNode(this._selectedNode.Id, raiseEvent);
                this._bttreeInst.EnsureSelectedNodeVisible();
            }
            else
            {
                this._bttreeInst.EnsureTopVisible();
            }

            SafeApplyTheme();

            _bttreeInst.EndUpdate();

        }

    }
}
