namespace CalraVia.GalviVex.Parser
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Xml;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.XML;
    using CalraVia.GalviVex.Model;
    using CalraVia.GalviVex.Localization;
    using Microsoft.XmlDiffPatch;
    using CalraVia.GalviVex.Gui.DynamicGrid;

    /// <summary>
    /// Reads and writes the parameter values of the project xml document.
    /// </summary>
    internal static class XMLConfParser
    {
        /// <summary>Attribute name inside the xml node for tabs.</summary>
        private const string _name = "name";

        #region Reading

        /// <summary>
        /// Reading the project values.
        /// </summary>
        /// <param name="e">Entities instance where the model view is defined.</param>
        /// <param name="projectXml">The xml document to be parsed</param>
        /// <param name="onItemAddEventArgs">Returns the events args list for the entities that have at least one item.</param>
        /// <param name="thereAreModifications">Returns true if some modifications have been done in the xml.</param>
        internal static void ReadProjectXml(Entities e, XmlDocument projectXml, out List<OnItemAddEventArg> onItemAddEventArgs, GalviVexManager manager, out bool thereAreModifications)
        {
            // Init the out vars.
            thereAreModifications = false;
            onItemAddEventArgs = new List<OnItemAddEventArg>();

            // Getting the first view node.
            List<Node> nodes = e.GetNodes();
            if (nodes == null)
            {
                return;
            }
            bool nodeModified = false;
            foreach (Node node in nodes)
            {
                // Generate recursively parameterValues in the internal project database.
                List<OnItemAddEventArg> itemAddEventArgs;
                ReadNodeContent(node, projectXml, e, out itemAddEventArgs, manager, out nodeModified);
                onItemAddEventArgs.AddRange(itemAddEventArgs);

                thereAreModifications = thereAreModifications ? true : nodeModified;
            }
        }

        /// <summary>
        /// Reading the project values for a node.
        /// </summary>
        /// <param name="projectXml">The xml document to be parsed</param>
        private static void ReadPrpNodeContent(Entities e, XmlDocument projectXml, Node node, GalviVexManager manager, out bool thereAreModifications)
        {
            thereAreModifications = false;

            try
            {
                List<Parameter> pars = e.GetParametersByNode(node.Nid);
                String parValue = String.Empty;
                foreach (Parameter par in pars)
                {
                    parValue = ReadLeaf(projectXml, par.GetAbsolutePath(), node.IsSCTemplate,
                        (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar || par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar));

                    if (node.IsSCTemplate || par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar || par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                    {
                        if (parValue == null)
                        {
                            if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                            {
                                par.Value = manager.RaiseGetCurrentDeviceLangCode();
                            }
                            else if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                            {
                                int? pack = manager.RaiseGetCurrentDeviceDefaultLangPackCode(manager.GetCurrentDeviceLang());
                                    if (!pack.HasValue)
                                        pack = -1;
                                par.Value = pack.ToString();
                            }
                            continue;
                        }
                    }


                    if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                    {
                        par.Value = manager.RaiseGetLangPackId(int.Parse(parValue)).ToString();
                        continue;
                    }

                    par.Value = parValue;

                    //Se il campo è una ResString e il contenuto è uguale alla valore "di fabbrica"
                    //allora imposto il tagId nella leaf del progetto (se non già presente).
                    if (par.IsResString() && parValue == par.Content.GetFixedDefaultValue())
                    {
                        SetLeaf(projectXml, par.GetAbsolutePath(), par.Value);
                        thereAreModifications = true;
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException(String.Format("Unable to retrieve values for node {0}", node.Nid));
            }

        }

        /// <summary>Method to write a leaf in the xml document.</summary>
        /// <param name="doc">Xml document to be updated.</param>
        /// <param name="leaf">Xml path of the leaf to be updated.</param>
        /// <param name="value">New value for the leaf.</param>
        internal static void SetLeaf(XmlDocument doc, string leaf, string value)
        {
            bool thereAreModifications;
            XMLConfParser.SetLeaf(doc, leaf, value, out thereAreModifications);
        }

        /// <summary>Method to write a leaf in the xml document.</summary>
        /// <param name="doc">Xml document to be updated.</param>
        /// <param name="leaf">Xml path of the leaf to be updated.</param>
        /// <param name="value">New value for the leaf.</param>
        internal static void SetLeaf(XmlDocument doc, string leaf, string value, out bool thereAreModifications)
        {
            thereAreModifications = false;
            try
            {
                if (String.IsNullOrEmpty(leaf))
                    return;
                XmlNode leafNode = doc.SelectSingleNode(leaf);
                if (leafNode == null)
                    throw new BTException("Leaf node not founf: " + leaf);
                if (leafNode.InnerXml != value)
                {
                    thereAreModifications = true;
                    leafNode.InnerXml = value;
                }
            }
            catch (Exception e)
            {
                if (e is BTException)
                    throw e;

                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n"
                    + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }

        #endregion


        #region Writing

        /// <summary>
        /// Writing the parameter value into the project xml document.
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="parameter"></param>
        /// <param name="manager"></param>
        /// <param name="thereAreModifications"></param>
        /// <returns></returns>
        internal static bool WriteParameterValueToXml(XmlDocument projectXml, Parameter parameter, GalviVexManager manager, out bool thereAreModifications)
        {
            return WriteParameterValueToXml(projectXml, parameter, false, manager, out thereAreModifications);
        }

        /// <summary>
        /// Writing the parameter value into the project xml document.
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="parameter"></param>
        /// <param name="manager"></param>
        /// <param name="thereAreModifications"></param>
        /// <returns></returns>
        internal static bool WriteParameterValueToXml(XmlDocument projectXml, Parameter parameter, bool createIfPathNotExists, GalviVexManager manager, out bool thereAreModifications)
        {
            thereAreModifications = false;
            try
            {
                if (projectXml == null || parameter == null || String.IsNullOrEmpty(parameter.GetAbsolutePath()))
                    return false;

                XmlNode absolutePathNode = projectXml.SelectSingleNode(parameter.GetAbsolutePath());
                if (absolutePathNode == null)
                {
                    if (!createIfPathNotExists)
                    {
                        throw new BTException("Leaf node not found: " + parameter.GetAbsolutePath());
                    }

                    thereAreModifications = true;
                    XmlNode fatherNode = null;
                    if (!parameter.IsScNode && !String.IsNullOrEmpty(parameter.FatherDataSource))
                        fatherNode = projectXml.SelectSingleNode(parameter.FatherDataSource);

                    absolutePathNode = XMLParser.SafeCreateChildNode(parameter.IsScNode || String.IsNullOrEmpty(parameter.FatherDataSource) ?
                            projectXml : fatherNode,
                        String.IsNullOrEmpty(parameter.DataSource) ? parameter.Content.RelativeLeaf : String.Format("{0}/{1}", parameter.DataSource, parameter.Content.RelativeLeaf));
                }
                else
                {
                    manager.AddProjectModifiedPath(projectXml, parameter.GetAbsolutePath());
                }
                string valueToSet = parameter.Value;
                //Se è un packId devo tradurlo in packGL
                if (parameter.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    valueToSet = manager.RaiseGetLangPackGL(int.Parse(parameter.Value)).ToString();
                }

                if (absolutePathNode.InnerXml != valueToSet)
                {
                    absolutePathNode.InnerXml = valueToSet;
                    thereAreModifications = true;
                }

                return true;
            }
            catch (Exception e)
            {
                if (e is BTException)
                    throw e;

                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n"
                    + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }


        /// <summary>
        /// Writing the dynamic node into the project xml document.
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="dynamicNode"></param>
        /// <param name="model"></param>
        /// <param name="manager"></param>
        /// <param name="thereAreModifications"></param>
        /// <returns></returns>
        internal static bool WriteDynamicNodeToXml(XmlDocument projectXml, DynamicNode dynamicNode, Entities model, GalviVexManager manager, out bool thereAreModifications)
        {
            return WriteDynamicNodeToXml(projectXml, dynamicNode, model, WriteDynAction.NotSpecified, null, manager, out thereAreModifications);
        }
        /// <summary>
        /// Writing the dynamic node into the project xml document.
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="dynamicNode"></param>
        /// <param name="model"></param>
        /// <param name="currWriteDynAction"></param>
        /// <param name="manager"></param>
        /// <param name="thereAreModifications"></param>
        /// <returns></returns>
        internal static bool WriteDynamicNodeToXml(XmlDocument projectXml, DynamicNode dynamicNode, Entities model, WriteDynAction currWriteDynAction, GridEntity affectedGridEntity, GalviVexManager manager, out bool thereAreModifications)
        {
            thereAreModifications = false;

            XmlNode node_clone = null;
            try
            {
                string tempDataSource = "";

                if (projectXml == null || dynamicNode == null || String.IsNullOrEmpty(dynamicNode.DataSource))
                    return false;

                //////////////////////// SELECT THE NODE
                tempDataSource = dynamicNode.GetDataSource();
                XmlNode dataSourceNode = projectXml.SelectSingleNode(dynamicNode.GetDataSource());
                if (dataSourceNode == null && !String.IsNullOrEmpty(dynamicNode.FatherDataSource))
                {
                    // try to generate a relative path based on the father node's datasource
                    try
                    {
                        thereAreModifications = true;
                        tempDataSource = dynamicNode.FatherDataSource;
                        XmlNode fatherNode = projectXml.SelectSingleNode(dynamicNode.FatherDataSource);
                        dataSourceNode = XMLParser.SafeCreateChildNode(fatherNode, dynamicNode.DataSource);
                    }
                    catch (Exception e)
                    {
                        if (e is BTException)
                            throw e;
                        throw new BTException(String.Format("Error generating relative dataSource. Nid:{0} (Unable to create node '{1}' below node '{2}')", dynamicNode.Nid, dynamicNode.DataSource, dynamicNode.FatherDataSource));
                    }
                }

                // verify if the node was found
                if (dataSourceNode == null)
                    throw new BTException("DataSource node not found: Nid:" + dynamicNode.Nid + " (node '" + dynamicNode.GetDataSource() + "' not found)");

                // this is the node where we have to apply the modifications
                XmlNode node = dataSourceNode;
                //////////////////////// --------------

                //////////////////////// BACK-UP THE NODE
                node_clone = node.CloneNode(true);
                XmlNodeList items = dynamicNode.ManageTabPages() ? node.SelectNodes("tabPage/item") : node.SelectNodes("item");
                List<XmlNode> items_clone = new List<XmlNode>();
                foreach (XmlNode item in items)
                {
                    items_clone.Add(item.CloneNode(true));
                }
                //////////////////////// --------------

                int oldItemPosition = -1;
                if (currWriteDynAction == WriteDynAction.NotSpecified)
                {
                    //Clear the grid entities.
                    if (dynamicNode.ManageTabPages())
                    {
                        XmlNodeList tabs = node.SelectNodes("tabPage");
                        foreach (XmlNode tabNode in tabs)
                        {
                            // Cancello il nodo che contiene i TAB e quindi riscrivo tutte le tab successivamente.
                            tabNode.ParentNode.RemoveChild(tabNode);
                        }
                    }
                    else
                    {
                        XmlNodeList tabs = node.SelectNodes("item");
                        foreach (XmlNode tabNode in tabs)
                        {
                            tabNode.ParentNode.RemoveChild(tabNode);
                        }
                    }
                    manager.AddProjectModifiedPath(projectXml, tempDataSource);
                }
                else
                {
                    if (dynamicNode.ManageTabPages())
                    {
                        XmlNodeList tabs;
                        tabs = node.SelectNodes("tabPage");

                        bool journalFinded = false;
                        int tabPos = -1;
                        foreach (XmlNode tabNode in tabs)
                        {
                            tabPos++;
                            oldItemPosition = -1;
                            XmlNodeList tabPageEntities = tabNode.SelectNodes("item");
                            foreach (XmlNode tabPageEntity in tabPageEntities)
                            {
                                oldItemPosition++;
                                if (affectedGridEntity.Id == Int32.Parse(tabPageEntity.Attributes["id"].Value))
                                {
                                    journalFinded = true;
                                    //add current node to journal
                                    manager.AddProjectModifiedPath(projectXml, XMLParser.CombinePath(tempDataSource, XMLParser.CombinePath(String.Format("tabPage[{0}]", tabPos + 1), String.Format("item[{0}]", oldItemPosition + 1))));
                                    tabPageEntity.ParentNode.RemoveChild(tabPageEntity);
                                    break;
                                }
                            }
                            if (journalFinded)
                                break;
                        }
                    }
                    else
                    {
                        XmlNodeList dynNodes;
                        dynNodes = node.SelectNodes("item");
                        foreach (XmlNode dynNode in dynNodes)
                        {
                            oldItemPosition++;
                            if (affectedGridEntity.Id == Int32.Parse(dynNode.Attributes["id"].Value))
                            {
                                manager.AddProjectModifiedPath(projectXml, XMLParser.CombinePath(tempDataSource, "item[" + (oldItemPosition + 1) + "]"));
                                dynNode.ParentNode.RemoveChild(dynNode);
                                break;
                            }
                        }
                    }
                }
                manager.AddProjectModifiedPath(projectXml, tempDataSource);


                if (dynamicNode.ManageTabPages())
                {
                    if (currWriteDynAction == WriteDynAction.NotSpecified)
                    {
                        //Re-write all the TabPages and their entities. WE HAVE TO REWRITE ALL THE ENTITIES OTHERWISE 
                        //THEY SWAP TABPAGES!!!!
                        //Example: Tab1 --> Entity1, Tab2 --> Entity2, Swap Tab2 with Tab1 => Tab1 --> Entity2, Tab2--> Entity1 EVEN IF THE ENTITY IS INTO THE RIGHT TABPAGE!!!
                        List<PMTabPage> alreadyWrittenPages = dynamicNode.GetTabPagesSorted();
                        foreach (PMTabPage page in alreadyWrittenPages)
                        {
                            //Re-write the tab with the others entities (also the next one IF PRESENT!)
                            XmlNode tabPage = CreateTabNodeOnDataSourceNode(projectXml, node, page.Name);

                            List<GridEntity> entitiesToWriteAgain = dynamicNode.GetAllEntitiesInPageSorted(page.Id);
                            foreach (GridEntity gridEntityToWriteAgain in entitiesToWriteAgain)
                            {
                                AppendNewItemToFatherNode(tabPage, gridEntityToWriteAgain, GetItemNodeById(items_clone, gridEntityToWriteAgain.Id));
                            }
                        }
                    }
                    else if (currWriteDynAction == WriteDynAction.ModifyXml || currWriteDynAction == WriteDynAction.AddXml)
                    {
                        // Search and replace the edited node
                        bool foundOldNode = false;
                        List<PMTabPage> alreadyWrittenPages = dynamicNode.GetTabPagesSorted();
                        int growPos = 0;

                        XmlNodeList tabst = node.SelectNodes("tabPage");
                        foreach (XmlNode tabst_node in tabst)
                        {
                            List<GridEntity> alreadyWrittenEntitiesForThisPage = dynamicNode.GetAllEntitiesInPageSorted(alreadyWrittenPages[growPos].Id);

                            foreach (GridEntity gridEntity in alreadyWrittenEntitiesForThisPage)
                                if (gridEntity.Id == affectedGridEntity.Id)
                                {
                                    if (currWriteDynAction == WriteDynAction.ModifyXml)
                                    {
                                        AppendNewItemToFatherNode(tabst_node, gridEntity, GetItemNodeById(items_clone, gridEntity.Id), oldItemPosition);
                                    }
                                    else
                                    {
                                        AppendNewItemToFatherNode(tabst_node, gridEntity, GetItemNodeById(items_clone, gridEntity.Id), -1);
                                        manager.AddProjectModifiedPath(projectXml, XMLParser.CombinePath(tempDataSource, XMLParser.CombinePath("tabPage[" + (growPos + 1) + "]", "item[" + (alreadyWrittenEntitiesForThisPage.Count) + "]")));
                                    }
                                    foundOldNode = true;
                                    break;
                                }
                            if (foundOldNode)
                                break;
                            growPos++;
                        }
                    }
                }
                else
                {
                    foreach (GridEntity gridEntity in dynamicNode.GetGridEntities(true))
                    {
                        if (currWriteDynAction == WriteDynAction.NotSpecified)
                        {
                            // dynamic node without pages in xml				
                            AppendNewItemToFatherNode(node, gridEntity, GetItemNodeById(items_clone, gridEntity.Id));
                        }
                        else if (currWriteDynAction == WriteDynAction.AddXml || currWriteDynAction == WriteDynAction.ModifyXml)
                        {
                            // dynamic node without pages in xml
                            if (gridEntity.Id == affectedGridEntity.Id)
                            {
                                if (currWriteDynAction == WriteDynAction.ModifyXml)
                                {
                                    AppendNewItemToFatherNode(node, gridEntity, GetItemNodeById(items_clone, gridEntity.Id), oldItemPosition);
                                }
                                else
                                {
                                    AppendNewItemToFatherNode(node, gridEntity, GetItemNodeById(items_clone, gridEntity.Id), -1);
                                    manager.AddProjectModifiedPath(projectXml, XMLParser.CombinePath(tempDataSource, "item[" + (dynamicNode.GetGridEntities(true).Count) + "]"));
                                }
                                break;
                            }
                        }
                    }
                }

                ///////////////////// RECURSIVE CALL DEPENDENT NODES!!!!!
                if (currWriteDynAction != WriteDynAction.RemoveXml && currWriteDynAction != WriteDynAction.ModifyXml)
                {
                    List<String> dep_nids = model.GetDependantNids(dynamicNode.Nid);
                    bool tmp_thereAreModifications = false;
                    foreach (string depNid in dep_nids)
                    {
                        DynamicNode childDynamicNode = model.GetDynamicNode(depNid);
                        if (childDynamicNode != null)
                        {//Child is a dynamicNode so call this function of Child itself
                            if (currWriteDynAction == WriteDynAction.AddXml)
                            {//if the child is a new FatherNode we have to re-write all the node and search the father into
                                if (String.IsNullOrEmpty(childDynamicNode.FatherGridEntityId) || childDynamicNode.FatherGridEntityId != affectedGridEntity.Id.ToString())
                                    continue;
                            }

                            WriteDynamicNodeToXml(projectXml, childDynamicNode, model, manager, out tmp_thereAreModifications);
                            thereAreModifications = thereAreModifications ? true : tmp_thereAreModifications;
                        }
                        else
                        {
                            Node childNode = model.GetNode(depNid);
                            if (childNode != null)
                            {//child is Node so call a different method
                                WritePropTplInstance(projectXml, childNode, model, manager, out tmp_thereAreModifications);
                                thereAreModifications = thereAreModifications ? true : tmp_thereAreModifications;
                            }
                        }
                    }
                }
                ///////////////////// --------------

                if (!thereAreModifications)
                {
                    XmlDiff diff = new XmlDiff();
                    thereAreModifications = !diff.Compare(node, node_clone);
                }

                return true;
            }
            catch (Exception e)
            {
                if (e is BTException)
                    throw e;

                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n"
                    + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }

        /// <summary>
        /// Get the specific node into the list with the specific ID
        /// </summary>
        /// <param name="nl"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        private static XmlNode GetItemNodeById(List<XmlNode> nl, int id)
        {
            string cId = id.ToString();
            if (nl == null || nl.Count == 0 || String.IsNullOrEmpty(cId))
                return null;
            foreach (XmlNode n in nl)
            {
                if (n != null && n.Attributes != null)
                {
                    XmlAttribute a = n.Attributes["id"];
                    if (a != null && a.Value != null && a.Value.Equals(cId))
                        return n;
                }
            }
            return null;
        }

        /// <summary>
        /// Write all node's parameters and all the others nodes/dynamic nodes that depend from this node.
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="prpNodeInstance"></param>
        /// <param name="model"></param>
        /// <param name="manager"></param>
        /// <param name="thereAreModifications"></param>
        internal static void WritePropTplInstance(XmlDocument projectXml, Node prpNodeInstance, Entities model, GalviVexManager manager, out bool thereAreModifications)
        {
            thereAreModifications = false;
            bool tmp_thereAreModifications = false;

            //////////////////// FOR EVERY NODE'S PARAMETER: WRITE 
            List<Parameter> parameters = model.GetParametersByNode(prpNodeInstance.Nid);
            foreach (Parameter param in parameters)
            {
                //Write normally
                XMLConfParser.WriteParameterValueToXml(projectXml, param, true, manager, out tmp_thereAreModifications);
                thereAreModifications = thereAreModifications ? true : tmp_thereAreModifications;
            }
            //////////////////// --------------

            //////////////////// FOR EVERY DEPENDENT NODE, DYNAMIC NODE: CALL THIS METHOD OR WriteDynamicNodeToXml(...)
            List<string> depNids = model.GetDependantNids(prpNodeInstance.Nid);
            foreach (string depNid in depNids)
            {
                DynamicNode childDynNode = model.GetDynamicNode(depNid);
                if (childDynNode != null)
                {
                    //Child is a dynamic node.
                    XMLConfParser.WriteDynamicNodeToXml(projectXml, childDynNode, model, manager, out tmp_thereAreModifications);
                    thereAreModifications = thereAreModifications ? true : tmp_thereAreModifications;
                }
                else
                {
                    //Child is a node. So RECURSIVE CALL THIS METHOD FOR THIS NODE INSTANCE
                    XMLConfParser.WritePropTplInstance(projectXml, model.GetNode(depNid), model, manager, out tmp_thereAreModifications);
                    thereAreModifications = thereAreModifications ? true : tmp_thereAreModifications;
                }
            }
            //////////////////// --------------
        }

        /// <summary>
        /// Appends a new 'item' node with the given parameter to the father's node
        /// </summary>
        /// <param name="fatherNodeOfItem"></param>
        /// <param name="gridEntity"></param>
        private static void AppendNewItemToFatherNode(XmlNode fatherNodeOfItem, GridEntity gridEntity, XmlNode previousCompleteNode)
        {
            AppendNewItemToFatherNode(fatherNodeOfItem, gridEntity, previousCompleteNode, -1);
        }

        /// <summary>
        /// Appends a new 'item' node with the given parameter to the father's node
        /// </summary>
        /// <param name="fatherNodeOfItem"></param>
        /// <param name="gridEntity"></param>
        private static void AppendNewItemToFatherNode(XmlNode fatherNodeOfItem, GridEntity gridEntity, XmlNode previousCompleteNode, int oldItemPosition)
        {
            DateTime startTime = DateTime.Now;
            Console.WriteLine("[XmlConfParser][AppendNewItemToFatherNode] start at {0}", startTime);
            XmlNode newItemNode;
            newItemNode = gridEntity.ToXmlNode(fatherNodeOfItem.OwnerDocument);

            // recupero il nodo completo 
            // questa operazione mi rigenera le pproprietà che non sono definite nella griglia
            // quindi perdita dell'informazione se il nodo non ha prima subito una operazione di lettura e salvataggio
            XmlNode newCompleteItemNode = MergeNodes(newItemNode, previousCompleteNode, gridEntity.NonMergeableNodes);

            XmlNodeList items = fatherNodeOfItem.SelectNodes("item");
            int itemsCount = items == null ? 0 : items.Count;

            if (oldItemPosition == -1)
                oldItemPosition = itemsCount;

            int pos = 0;
            bool wroteNode = false;
            StringBuilder builder = new StringBuilder();
            try
            {
                foreach (XmlNode child in fatherNodeOfItem.ChildNodes)
                {
                    if (pos == oldItemPosition && child.Name == "item")
                    {
                        builder.Append(newCompleteItemNode.OuterXml);
                        wroteNode = true;
                    }
                    builder.Append(child.OuterXml);

                    //If this is the last 'item' node so append the new entity node after it
                    if (pos == itemsCount - 1 && child.Name == "item" && !wroteNode)
                    {
                        builder.Append(newCompleteItemNode.OuterXml);
                        wroteNode = true;
                    }

                    if (child.Name == "item")
                    {
                        pos = pos + 1;
                    }
                }
                //If I haven't received a previous item append this:
                //Is the first node so the foor is empty or we have to rewrite all the nodes!
                if (!wroteNode)
                    builder.Append(newCompleteItemNode.OuterXml);

                fatherNodeOfItem.InnerXml = builder.ToString();
            }
            finally
            {
                builder = null;
            }

            DateTime endtime = DateTime.Now;
            Console.WriteLine("[XmlConfParser][AppendNewItemToFatherNode] end at {0}", endtime);
        }

        /// <summary>
        /// Compara i due nodi passati come parametro ed aggiunge al nodo più aggiornato
        /// le proprietà presenti nel nodo completo
        /// </summary>
        /// <param name="baseNode"></param>
        /// <param name="completeNode"></param>
        /// <returns></returns>
        private static XmlNode MergeNodes(XmlNode baseNode, XmlNode completeNode)
        {
            var nonMergeableNodes = new List<string>();

            return XMLConfParser.MergeNodes(baseNode, completeNode, nonMergeableNodes);
        }

        /// <summary>
        /// Compara i due nodi passati come parametro ed aggiunge al nodo più aggiornato
        /// le proprietà presenti nel nodo completo
        /// </summary>
        /// <param name="baseNode"></param>
        /// <param name="completeNode"></param>
        /// <returns></returns>
        private static XmlNode MergeNodes(XmlNode baseNode, XmlNode completeNode, List<string> nonMergeableNodes)
        {
            if (completeNode == null)
            {
                return baseNode;
            }

            var completeNodeChildren = ScanXmlNodeChildren(completeNode, null);

            foreach (var pair in completeNodeChildren)
            {
                var xPath = pair.Key;
                var xmlNode = pair.Value;

                var existentNode = baseNode.SelectSingleNode(xPath);
                if (existentNode == null)
                {
                    //nonMergeableNodes contain the nodes that don't have to be copied
                    var isMergeable = true;
                    if(nonMergeableNodes != null && nonMergeableNodes.Count > 0)
                        foreach (var currNonMergeableNode in nonMergeableNodes)
                            if (xPath == currNonMergeableNode)
                            {
                                isMergeable = false;
                                break;
                            }

                    if (isMergeable)
                        SafeAppendChild(baseNode, xPath, xmlNode);
                }
            }

            return baseNode;
        }

        /// <summary>
        /// Analizza il nodo ed i suoi figli restituendo il path XPath ed il riferimento al nodo
        /// </summary>
        /// <param name="n"></param>
        /// <param name="baseXPath"></param>
        /// <returns></returns>
        private static Dictionary<string, XmlNode> ScanXmlNodeChildren(XmlNode n, string baseXPath)
        {
            try
            {
                var result = new Dictionary<string, XmlNode>();

                foreach (XmlNode xmln in n.ChildNodes)
                {
                    if (xmln.NodeType != XmlNodeType.Element)
                        continue;
                    var currName = xmln.Name;
                    var currXpath = string.IsNullOrEmpty(baseXPath) ? currName : baseXPath + @"/" + currName;
                    if (!result.ContainsKey(currXpath))
                        result.Add(currXpath, xmln);

                    var resultChild = XMLConfParser.ScanXmlNodeChildren(xmln, currXpath);

                    foreach (var pair in resultChild)
                    {
                        if (!result.ContainsKey(pair.Key))
                            result.Add(pair.Key, pair.Value);
                    }
                }

                return result;
            }
            catch (Exception ex)
            {
                throw new BTException("Unable scanning xml node children", ex);
            }
        }

        /// <summary>
        /// Regenerate the node to write to be sure to write all
        /// the informations it contains in the Sc.xml
        /// </summary>
        /// <param name="previousItemNode"></param>
        /// <param name="gridEntityXml"></param>
        /// <returns></returns>
        private static string CompleteItemXmlWithUnknownInfos(XmlNode previousItemNode, string gridEntityXml, List<String> childNodeNamesManagedByMe)
        {
            if (previousItemNode == null)
                return gridEntityXml;

            //Get the children of the old node
            XmlNodeList childNodesInfos = previousItemNode.ChildNodes;
            string oldNodeInformation = String.Empty;
            foreach (XmlNode childNode in childNodesInfos)
            {//Find the node I don't manage
                if (childNode.NodeType == XmlNodeType.Element && !childNodeNamesManagedByMe.Contains(childNode.Name))
                {
                    oldNodeInformation += childNode.OuterXml;
                }
            }

            return gridEntityXml.Replace(@"</item>", oldNodeInformation + @"</item>");
        }

        /// <summary>
        /// Gets the names of the child nodes managed by the grid
        /// </summary>
        /// <param name="gridEntityXml"></param>
        /// <returns>Child Node's name list</returns>
        private static List<string> GetChildNodeNames(string gridEntityXml)
        {
            List<String> result = new List<string>();

            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            try
            {
                doc.LoadXml(gridEntityXml);
            }
            catch (Exception)
            {
                return result;
            }

            if (doc.DocumentElement == null)
                return result;

            foreach (XmlNode child in doc.DocumentElement.ChildNodes)
            {
                if (child.NodeType == XmlNodeType.Element && !result.Contains(child.Name))
                {
                    result.Add(child.Name);
                }
            }

            return result;
        }



        /// <summary>
        /// Creates a new TabNode append it to datasource node.
        /// </summary>
        /// <param name="prj">Project's xml document.</param>
        /// <param name="dataSourceNode">The DataSource of the dynamic node.</param>
        /// <param name="tabPageName">Tab's name</param>
        /// <returns>The new TabNode.</returns>
        private static XmlNode CreateTabNodeOnDataSourceNode(XmlDocument prj, XmlNode dataSourceNode, string tabPageName)
        {
            XmlNode newTabNode = prj.CreateNode(XmlNodeType.Element, "tabPage", null);
            XmlAttribute name_attr = prj.CreateAttribute(_name);
            name_attr.Value = tabPageName;
            newTabNode.Attributes.Append(name_attr);
            dataSourceNode.AppendChild(newTabNode);
            return newTabNode;
        }



        /// <summary>
        /// Remove a list of entity ids
        /// </summary>
        /// <param name="projectXml"></param>
        /// <param name="dynamicNode"></param>
        /// <param name="ids"></param>
        /// <param name="manager"></param>
        internal static void RemoveEntities(XmlDocument projectXml, DynamicNode dynamicNode, List<int> ids, GalviVexManager manager)
        {
            if (ids == null || ids.Count < 1)
                return;

            XmlNode dataSourceNode = projectXml.SelectSingleNode(dynamicNode.GetDataSource());
            List<int> entityIds = dynamicNode.GetEntityIds();

            foreach (int myId in ids)
            {
                //Impongo la modifica nel percorso dell'item XML!
                string itemDataSource = dynamicNode.GetItemDataSource(myId.ToString());

                if (dynamicNode.ManageTabPages())
                {
                    string journalPath = XMLParser.AddIndexToLastTagInPath(projectXml, itemDataSource, "tabPage");
                    manager.AddProjectModifiedPath(projectXml, journalPath);
                }
                else
                {
                    manager.AddProjectModifiedPath(projectXml, itemDataSource);
                }

                XmlNode itemNodeToModify = projectXml.SelectSingleNode(itemDataSource);

                for (XmlNode nextSimblingNode = itemNodeToModify.NextSibling;
                    nextSimblingNode != null;
                    nextSimblingNode = nextSimblingNode.NextSibling)
                {
                    if (nextSimblingNode.Name == "item")
                    {
                        string currItemDataSource = XMLParser.ChangeLastId(itemDataSource, nextSimblingNode.Attributes["id"].Value.ToString());
                        if (dynamicNode.ManageTabPages())
                        {
                            string currJournalPath = XMLParser.AddIndexToLastTagInPath(projectXml, currItemDataSource, "tabPage");
                            manager.AddProjectModifiedPath(projectXml, currJournalPath);
                        }
                        else
                        {
                            manager.AddProjectModifiedPath(projectXml, currItemDataSource);
                        }
                    }
                }
            }

            //Effettuo la cancellazione effettiva delle entità
            foreach (int myId in ids)
            {
                String itemDataSource = dynamicNode.GetItemDataSource(myId.ToString());

                XmlNode itemNodeToModify = projectXml.SelectSingleNode(itemDataSource);

                itemNodeToModify.ParentNode.RemoveChild(itemNodeToModify);
            }
        }

        /// <summary>
        /// Reading the dynamic node values.
        /// </summary>
        /// <param name="projectXml">The xml document to be parsed</param>
        internal static void ReadDynamicNodeContent(XmlDocument projectXml, DynamicNode dnode, out List<OnItemAddEventArg> onItemAddEventArgs)
        {
            onItemAddEventArgs = new List<OnItemAddEventArg>();

            if (dnode.ManageTabPages()) // dynamic node with pages in xml
            {
                string tabPageXPath = string.Format("{0}/{1}", dnode.GetDataSource(), "tabPage");
                XmlNodeList tabPageNodes = projectXml.SelectNodes(tabPageXPath);

                if (tabPageNodes == null || tabPageNodes.Count <= 0)
                    return;

                foreach (XmlNode tabPageNode in tabPageNodes)
                {
                    PMTabPage TabPage = ParseTabPageNode(tabPageNode, dnode.GetNextTabId(), dnode.GetNextTabOrder());
                    dnode.AddTabPage(TabPage);

                    //Read all nodes and associate it in the current tab ID
                    XmlNodeList entityNodes = tabPageNode.SelectNodes("item");
                    if (entityNodes == null)
                        continue;

                    if (entityNodes.Count <= 0)
                        continue;

                    foreach (XmlNode entityNode in entityNodes)
                    {
                        OnItemAddEventArg itemAddEventArg;
                        CreateGridEntityFromXmlNode(dnode, entityNode, TabPage.Id, out itemAddEventArg);
                        if (itemAddEventArg != null)
                            onItemAddEventArgs.Add(itemAddEventArg);
                    }
                }
            }
            else
            {
                // dynamic node without pages in xml
                string xpath = string.Format("{0}/{1}", dnode.GetDataSource(), "item");
                XmlNodeList nodes = projectXml.SelectNodes(xpath);

                if (nodes == null || nodes.Count <= 0)
                    return;

                foreach (XmlNode node in nodes)
                {
                    OnItemAddEventArg itemAddEventArg;
                    CreateGridEntityFromXmlNode(dnode, node, null, out itemAddEventArg);
                    if (itemAddEventArg != null)
                        onItemAddEventArgs.Add(itemAddEventArg);
                }
            }
        }

        /// <summary>
        /// Method to generate a grid entity from a xml node without treating tab creation into 
        /// it... Useful ONLY for Import/Export and not for normal SC importing where we have
        /// to treat words and tabs creation!
        /// </summary>
        /// <param name="dynamicNode"></param>
        /// <param name="xmlNode"></param>
        /// <param name="tabId"></param>
        /// <param name="onItemAddEventArg"></param>
        private static void CreateGridEntityFromXmlNode(DynamicNode dynamicNode, XmlNode xmlNode, int? tabId, out OnItemAddEventArg onItemAddEventArg)
        {
            onItemAddEventArg = null;

            GridEntity gridEntity = ParseGridEntity(dynamicNode.EntityModel, xmlNode,
                dynamicNode.GetNextEntityOrder(), dynamicNode.GetGridEntities(true),
                dynamicNode.GetDataSource(), dynamicNode.ManageTabPages());
            if (tabId != null)
                gridEntity.TabPageId = (Int32)tabId;
            dynamicNode.AddEntity(gridEntity);

            NodeEvent nodeEvent = dynamicNode.GetEventByType(EventType.OnAddItem);
            if (nodeEvent != null)
            {
                // Setting the argument for the out parameter.
                onItemAddEventArg = new OnItemAddEventArg
                {
                    EntityId = gridEntity.Id.ToString(),
                    NodeEvent = dynamicNode.GetEventByType(EventType.OnAddItem),
                    TheNode = dynamicNode
                };
            }
        }

        /// <summary>
        /// Reserialize a itemNode of xml into Grid Enity and add it to dynamic node.
        /// </summary>
        /// <param name="model">The model of the dynamic node.</param>
        /// <param name="itemNode">The xml node of the item.</param>
        /// <param name="order">The order of the Entity.</param>
        /// <param name="otherEntities">The other entities of the dynamic node.</param>
        /// <returns>The grid entity.</returns>
        private static GridEntity ParseGridEntity(GridEntityModel model, XmlNode itemNode, int order,
            List<GridEntity> otherEntities, string nodeDataSource, bool manageTabs)
        {
            int id = GetIdFromXmlNode(itemNode);
            GridEntity gridEntity = new GridEntity(model, order, id, otherEntities, false, nodeDataSource, manageTabs);
            for (int i = 0; i < gridEntity.Entities.Count; i++)
            {
                GridCellEntity p = gridEntity.Entities[i];
                if (!p.IsPartOf)
                {
                    XmlNode propertyNode = itemNode.SelectSingleNode(p.Content.RelativeLeaf);
                    // if the xml node miss a property node, so use the default content value
                    string pValue = propertyNode == null ? p.Content.GetDefaultValue(otherEntities) : propertyNode.InnerXml;
                    p.Value = pValue;
                    p.Pid = gridEntity.Id.ToString();
                }
            }

            // parse the values of the dependent cells
            gridEntity.UpdateDependantCellValues();

            return gridEntity;
        }

        /// <summary>
        /// Gets an attribute named 'id' as valued.
        /// If none are found it will generate a new random numeric string id
        /// </summary>
        /// <param name="node">Node to analyze for "id" attribute.</param>
        private static int GetIdFromXmlNode(XmlNode node)
        {
            string idStr;
            int id;
            if (node == null)
            {
                //Get a new random Id
                idStr = DynamicGridUtility.GetNextRid();
                if (!int.TryParse(idStr, out id))
                    throw new BTException(String.Format("The generated rid '{0}' has to be numeric!", idStr));
            }
            else
            {
                XmlAttribute attr = node.Attributes["id"];
                idStr = attr == null ? DynamicGridUtility.GetNextRid() : attr.Value;
                if (!int.TryParse(idStr, out id))
                    throw new BTException(String.Format("The node '{0}' has to contain a numeric {1} value!", node.Name, "id"));
            }
            return id;
        }

        /// <summary>
        /// Reserialize a tabpage of xml into PMTabPage.
        /// </summary>
        /// <param name="node">The xml node of the tab.</param>
        /// <param name="id">The id of the tab.</param>
        /// <param name="order">The order of the tab.</param>
        /// <returns>The PMTabPage reserialized from xml node.</returns>
        private static PMTabPage ParseTabPageNode(XmlNode node, int id, int order)
        {
                string nameAttr = XMLConfParser._name;
                if (node.Attributes[nameAttr] == null)
                {
                    throw new BTException(string.Format(Localize.GetString("err.AttributeMandatory"),
                        nameAttr));
                }

                string name = node.Attributes[nameAttr].Value;

                PMTabPage tabPage = new PMTabPage(id, name, order);
                return tabPage;
        }



        /// <summary>Method to read a leaf in the xml document.</summary>
        /// <param name="projectXml">Xml document to be read.</param>
        /// <param name="leaf">Xml path of the leaf to be readed.</param>
        /// <returns>Value of the leaf.</returns>
        internal static string ReadLeaf(XmlDocument projectXml, string leaf)
        {
            return ReadLeaf(projectXml, leaf, false, false);
        }

        /// <summary>Method to read a leaf in the xml document.</summary>
        /// <param name="projectXml">Xml document to be read.</param>
        /// <param name="leaf">Xml path of the leaf to be readed.</param>
        /// <returns>Value of the leaf.</returns>
        private static string ReadLeaf(XmlDocument projectXml, string leaf, bool isSCTemplate, bool isLocalizerParameter)
        {
            XmlNode leafNode = null;
            try
            {
                leafNode = projectXml.SelectSingleNode(leaf);
                if (leafNode == null)
                {
                    if (isSCTemplate || isLocalizerParameter)
                        return null;

                    throw new BTException(String.Format(Localize.GetString("err.XmlParsingError.NoLeaf"), leaf));
                }

                return leafNode.InnerXml.Trim();
            }
            catch (Exception e)
            {
                if (e is BTException)
                    throw e;

                throw new BTException(Localize.GetString("err.confXMLParsingError") + "\n" +
                    Localize.GetString("err.exceptionMsg") + e.Message);
            }
            finally
            {
                leafNode = null;
            }
        }

        /// <summary>
        /// Append the xml node in the correct hierarchy.
        /// </summary>
        /// <param name="father">Parent node.</param>
        /// <param name="xPath">Sub-hierarchy Xml.</param>
        /// <param name="child">Child node.</param>
        private static void SafeAppendChild(XmlNode father, string xPath, XmlNode child)
        {
            string[] pathTree = xPath.Split(new char[] { '/' });
            if (pathTree.Length == 1)
            {
                father.AppendChild(child);
                return;
            }

            string currTag = pathTree[0];
            XmlNode currNode = XMLParser.SafeCreateChildNode(father, currTag);

            xPath = xPath.Replace(String.Format("{0}/", currTag), String.Empty);
            SafeAppendChild(currNode, xPath, child);
        }

        #endregion

        #region Reading solo per ImportExport
        /// <summary>
        /// Reading the values for a Node.
        /// </summary>
        /// <param name="node">The node instance containing the DataSource.</param>
        /// <param name="projectXml">The xml document to be parsed</param>
        /// <param name="modelInstance">The model to be used to generate the dynamic node.</param>
        /// <param name="onItemAddEventArgs">List of events args for the grid entities of the child items.</param>
        /// <param name="manager">The application manager.</param>
        internal static void ReadNodeContent(Node node, XmlDocument projectXml, Entities modelInstance,
            out List<OnItemAddEventArg> onItemAddEventArgs, GalviVexManager manager)
        {
            bool thereAreModifications;
            XMLConfParser.ReadNodeContent(node, projectXml, modelInstance, out onItemAddEventArgs, manager, out thereAreModifications);
        }

        /// <summary>
        /// Reading the values for a Node.
        /// </summary>
        /// <param name="node">The node instance containing the DataSource.</param>
        /// <param name="projectXml">The xml document to be parsed</param>
        /// <param name="modelInstance">The model to be used to generate the dynamic node.</param>
        /// <param name="onItemAddEventArgs">List of events args for the grid entities of the child items.</param>
        /// <param name="manager">The application manager.</param>
        /// <param name="thereAreModifications"></param>
        private static void ReadNodeContent(Node node, XmlDocument projectXml, Entities modelInstance,
            out List<OnItemAddEventArg> onItemAddEventArgs, GalviVexManager manager, out bool thereAreModifications)
        {
            // Init out params.
            thereAreModifications = false;
            if (node is DynamicNode)
            {
                DynamicNode dnode = node as DynamicNode;
                XMLConfParser.ReadDynamicNodeContent( projectXml, dnode, out onItemAddEventArgs);
            }
            else
            {
                onItemAddEventArgs = new List<OnItemAddEventArg>();
                // Generate recursively parameterValues in the internal project database.
                XMLConfParser.ReadPrpNodeContent(modelInstance, projectXml, node, manager, out thereAreModifications);
            }
        }
        #endregion
    }
}
