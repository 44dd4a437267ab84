/*
 * Keeps the in-memory model of a configuration tree: nodes, categories, parameters, templates and
 * events, each stored in a dictionary keyed by its id. Side maps link a parameter to its category
 * and a category to its node, XML leaves to parameter ids and node ids, and dynamic nodes to their
 * entity model ids. Callers register items through the Add methods, then call FillLeafNodeIdDict
 * and FillLeafParametersDescriptionDict, whose lookups expect every parameter's category to be
 * registered already. Template cloning makes new nodes, categories and parameters with fresh ids
 * from the IDGenerator fields and returns old-to-new id maps, which CloneEvents uses to copy
 * template events. Removing a node also removes its categories, their parameters and the cloned
 * events of that node; after Dispose the instance is unusable.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core;
using CalraVia.GUI.Template;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Localization;
using System.Linq;
using CalraVia.GalviVex.Parser;
using CalraVia.Core.Validation;
using CalraVia.Core.Misc;
using CalraVia.Core.SDCCore;
using CalraVia.Core.XML;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Every lookup by id goes through one of the dictionaries below. Most getters return new
    /// lists, but a few return the stored list itself, so a caller that edits such a list also
    /// changes the model; each of those is noted at its method.
    /// </summary>
    internal class Entities
    {
        #region variables

        /// <summary>
        /// Set by the constructor or the property; within this class it is only cleared, in
        /// Dispose.
        /// </summary>
        List<String> _localizationStrings = null;

        /// <summary>
        /// Dizionario di categorie esistenti
        /// </summary>
        private Dictionary<String, Category> _dictCategories = new Dictionary<String, Category>();

        /// <summary>
        /// Dizionario di parametri  esistenti
        /// </summary>
        private Dictionary<String, Parameter> _dictParameters = new Dictionary<String, Parameter>();

        /// <summary>
        /// Cache of the parameters with IsComputed set, sorted by Order. Null means it must be
        /// rebuilt: GetComputedParameters rebuilds it, and AddParameter and RemoveParameter set it
        /// back to null.
        /// </summary>
        List<Parameter> _computedParameters = null;

        /// <summary>
        /// Dizionario per cui ad ogni elemento foglia vengono associati tutti i parametri del plugin che lo utilizzano
        /// </summary>
        private Dictionary<String, List<String>> _dictLeafParameter = new Dictionary<String, List<String>>();

        /// <summary>
        /// Leaf to description texts, rebuilt from scratch by each
        /// FillLeafParametersDescriptionDict call.
        /// </summary>
        private Dictionary<String, List<String>> _dictLeafParametersDescription = new Dictionary<System.String, List<String>>();

        /// <summary>
        /// Maps an (entity id, father node id) pair to the node ids created for it. Lookups build a
        /// fresh EntityNode, so they find the stored entry only through EntityNode's own equality.
        /// </summary>
        Dictionary<EntityNode, List<String>> _dictEntityNodeNewNode = new Dictionary<EntityNode, List<String>>();

        /// <summary>
        /// Leaf or dynamic node data source to node ids; FillLeafNodeIdDict fills it.
        /// </summary>
        Dictionary<String, List<String>> _dictLeafNodeIds = new Dictionary<string, List<string>>();

        /// <summary>
        /// Category id to node id, written by AddCategory and read by GetNodeIdByCategoryId and
        /// GetCategoriesByNode.
        /// </summary>
        Dictionary<String, String> _dictCategoryIdNodeId = new Dictionary<string, string>();
        /// <summary>
        /// Parameter id to category id, written by AddParameter. Combined with the map above, it
        /// resolves a pid to its node id in two steps.
        /// </summary>
        Dictionary<String, String> _dictParameterIdCategoryId = new Dictionary<String, String>();

        /// <summary>
        /// All registered nodes by nid, dynamic ones included.
        /// </summary>
        Dictionary<String, Node> _dictNodes = new Dictionary<String, Node>();

        /// <summary>
        /// Holds only the DynamicNode instances of _dictNodes; AddNode and RemoveDynamicNode keep
        /// the two maps aligned.
        /// </summary>
        Dictionary<String, DynamicNode> _dictDynamicNodes = new Dictionary<string, DynamicNode>();

        /// <summary>
        /// Entity model id to the nid of the dynamic node that owns it;
        /// GetGridEntitiesByEntityTypeId and GetGridEntity read it.
        /// </summary>
        Dictionary<String, String> _dictEntityIdNodeId = new Dictionary<String, String>();


        /// <summary>
        /// Templates by Tid, filled through AddTemplate.
        /// </summary>
        Dictionary<string, Template> _dictTemplates = new Dictionary<System.String, Template>();

        /// <summary>
        /// Stored in insertion order until OrderEventsByPriority runs; the query methods sort their
        /// own results by Priority anyway.
        /// </summary>
        List<Event> _eventsList = new List<Event>();

        /// <summary>
        /// Id sources for parameters, categories, nodes and entities. They are passed to the clone
        /// methods so that cloned items get new ids.
        /// </summary>
        IDGenerator _pidGenerator = new IDGenerator();
        IDGenerator _cidGenerator = new IDGenerator();
        IDGenerator _nidGenerator = new IDGenerator();
        IDGenerator _eidGenerator = new IDGenerator();

        /// <summary>
        /// Father nid to the nids of template nodes created under it; GetDependantNids and
        /// GetDescendants read it.
        /// </summary>
        Dictionary<String, List<String>> _dictNidDependantNid = new Dictionary<string, List<string>>();
        /// <summary>
        /// Parameters with a non-empty LinkedNodeId, built on the first GetAllLinkedParamters call
        /// and returned as is after that.
        /// </summary>
        List<Parameter> _linkedParameters;

        #endregion variables


        #region properties
        
        /// <summary>
        /// Shares the same list reference as the constructor argument; no copy is made.
        /// </summary>
        internal List<String> LocalizationStrings
        {
            get { return _localizationStrings; }
            set { _localizationStrings = value; }
        }

        /// <summary>
        /// Returns the current field. FillLeafParametersDescriptionDict replaces the field with a
        /// new instance, so a reference held across that call still points at the old dictionary.
        /// </summary>
        internal Dictionary<String, List<String>> DictLeafParametersDescription
        {
            get { return _dictLeafParametersDescription; }
        }

        /// <summary>
        /// Returns the live dictionary, which FillLeafNodeIdDict fills.
        /// </summary>
        internal Dictionary<String, List<String>> DictLeafNodeIds
        {
            get { return _dictLeafNodeIds; }
        }

        #endregion properties

        
        //-----------------------------------------------------------------------------
        internal Entities(List<String> localizationStrings)
        {
            // Only the localization list comes from the caller; every dictionary is created at its
            // declaration.
            _localizationStrings = localizationStrings;
        }

        /// <summary>
        /// Cancella tutti i nodi dinamici e il loro contenuto
        /// </summary>
        internal void ClearDynamicNodes()
        {
            // Generated nodes are removed first, so they are already gone from _dictDynamicNodes
            // when the list below is taken. Only the dynamic nodes that remain are reset.
            RemoveDynamicallyGeneratedNodes();
            List<DynamicNode> nodes = GetAllDynamicNodes();

            nodes.ForEach(delegate(DynamicNode node)
            {
                // elimina entity dinamiche
                node.ResetDynamicEntities();
                // elimina tab dinamici
                node.ResetTabPages();
                // Reset della Page Selezionata
                node.ResetSelectedPage();
                // Stato Griglia.
                node.GetGridStatus.Reset();
            });
        }

        /// <summary>
        /// Drops every node marked IsDynamicallyGenerated, together with its categories, parameters
        /// and cloned events, through RemoveNode.
        /// </summary>
        private void RemoveDynamicallyGeneratedNodes()
        {
            // GetNodes returns a copy of the values, so RemoveNode can change _dictNodes while
            // this deferred query is being enumerated.
            IEnumerable<Node> nodes = GetNodes().Where(node => node.IsDynamicallyGenerated);
            foreach (Node node in nodes)
            {
                RemoveNode(node.Nid);
            }
        }

        //-----------------------------------------------------------------------------
        internal List<GridEntity> GetAllDynamicEntities()
        {
            // Concatenates the grid entities of every dynamic node, in the dictionary's
            // enumeration order.
            List<GridEntity> allGridEntities = new List<GridEntity>();

            List<DynamicNode> grdCntrls = GetAllDynamicNodes();
            foreach (DynamicNode grdCntrl in grdCntrls)
            {
                allGridEntities.AddRange(grdCntrl.GetGridEntities(false));
            }
            return allGridEntities;
        }

        //-----------------------------------------------------------------------------
        internal List<DynamicNode> GetAllDynamicNodes()
        {
            // A snapshot list, so callers may remove nodes while they iterate it.
            return _dictDynamicNodes.Values.ToList();
        }

        /// <summary>
        /// Returns every registered node flagged IsSCTemplate, dynamic or not.
        /// </summary>
        internal List<Node> GetAllScNodes()
        {
            List<Node> scNodes = new List<Node>();
            foreach (Node n in _dictNodes.Values)
            {
                if (n.IsSCTemplate)
                {
                    scNodes.Add(n);
                }
            }
            return scNodes;
        }

        internal GridEntityModel GetEntityModel(String id)
        {
            // Takes the first dynamic node whose EntityModel.Id equals id and returns its model,
            // or null when none matches.
            IEnumerable<GridEntityModel> entities = GetAllDynamicNodes().Where(g => g.EntityModel.Id.Equals(id)).Select(g => g.EntityModel);
            return entities.FirstOrDefault<GridEntityModel>();
        }

        internal DynamicNode GetNodeByEntityTypeId(String id)
        {
            // Unlike GetDynamicNodeByEntityModelId, several matches are accepted here and the
            // first one is returned.
            IEnumerable<DynamicNode> entities = GetAllDynamicNodes().Where(g => g.EntityModel.Id.Equals(id));
            return entities.FirstOrDefault<DynamicNode>();
        }


        //-----------------------------------------------------------------------------
        internal static EntityStatus GetModelEntityStatus(EntityStatus actualStatus, EntityStatus statusToBeSet)
        {
            // A status only gets more severe: Error stays Error; Warning ignores Ok (Warning + Ok
            // gives Warning) but accepts Error (Warning + Error gives Error); any other current
            // status simply takes statusToBeSet.
            if (actualStatus == EntityStatus.Error)
            {
                return actualStatus;
            }
            else if (actualStatus == EntityStatus.Warning)
            {
                if (statusToBeSet == EntityStatus.Ok)
                    return actualStatus;
            }
            return statusToBeSet;
        }
        
        //-----------------------------------------------------------------------------
        internal List<GridEntity> GetDynamicEntitiesById(int id)
        {
            // Ids are compared across all dynamic nodes, so entities from several nodes can share
            // one id and all of them are returned.
            IEnumerable<GridEntity> ret = GetAllDynamicEntities().Where(ntt => ntt.Id == id);
            return ret.ToList();
        }

        //-----------------------------------------------------------------------------
        internal GridCellEntity GetDynamicEntityColumnByLeafAndEntityId(int id, String leaf)
        {
            List<GridEntity> entitiesById = GetDynamicEntitiesById(id);
            foreach (GridEntity gridEntity in entitiesById)
            {
                foreach (GridCellEntity child in gridEntity.Entities)
                {
                    // The cell path has its tab page and item parts removed before it is compared
                    // with leaf; the first matching cell of the first matching entity is returned.
                    if (GalviVexUtility.GetXPathWithoutTabAndItem(child.GetAbsolutePath()).Equals(leaf))
                        return child;
                }
            }
            return null;
        }

        #region Category
        //-----------------------------------------------------------------------------
        internal List<Category> GetAllCategories()
        {
            return _dictCategories.Values.ToList();
        }

        //-----------------------------------------------------------------------------
        internal Category GetCategory(String id)
        {
            // Returns null for an unknown id instead of throwing, unlike GetParameter.
            if (!_dictCategories.ContainsKey(id))
                return null;
            return _dictCategories[id];
        }

        //-----------------------------------------------------------------------------        
        internal List<Category> GetChildCategories(String idCategory)
        {
            Category category = GetCategory(idCategory);

            if (category == null)
                return new List<Category>();

            List<Category> ret = new List<Category>();

            foreach (String childId in category.ChildCategoriesId)
            {
                // A child id with no registered category adds a null entry to the result.
                ret.Add(GetCategory(childId));
            }
            return ret;
        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetChildParameters(String idCategory)
        {
            Category category = GetCategory(idCategory);

            if (category == null)
                return new List<Parameter>();

            List<Parameter> ret = new List<Parameter>();

            foreach (String childId in category.ChildParametersId)
            {
                // GetParameter throws BTException if a listed child id is not registered.
                ret.Add(GetParameter(childId));
            }
            return ret;
        }


        internal List<Parameter> GetSortedChildParameters(String idCategory)
        {
            // OrderBy is stable, so parameters with equal Order keep the order of
            // ChildParametersId.
            IEnumerable<Parameter> outList = GetChildParameters(idCategory).OrderBy(c => c.Order);
            return outList.ToList<Parameter>();
        }

        internal List<Category> GetSortedChildCategories(String idCategory)
        {
            IEnumerable<Category> outList = GetChildCategories(idCategory).OrderBy(c => c.Order);

            return outList.ToList<Category>();
        }
       
        #endregion Category

        #region Parameter

        //-----------------------------------------------------------------------------
        internal Parameter GetParameter(String id)
        {
            // This overload throws for an unknown id.
            return GetParameter(id, true);
        }

        internal List<Parameter> RetrieveWritableParameters()
        {
            List<Parameter> retList = new List<Parameter>();

            foreach (Parameter pp in _dictParameters.Values)
            {
                // Only parameters that are both editable and visible are returned.
                if (!pp.ReadOnly && pp.Visible)
                {
                    retList.Add(pp);
                }
            }
            return retList;
        }

        //-----------------------------------------------------------------------------
        internal Parameter GetParameter(String id, Boolean throwException)
        {
            if (!_dictParameters.ContainsKey(id))
            {
                // When throwException is false, an unknown id yields null.
                if (throwException)
                    throw new BTException(string.Format("Parametro {0} inesistente", id));
                else
                    return null;
            }

            //Provvisorio fix
            if (!_dictParameters.ContainsKey(id))
                return null;

            return _dictParameters[id];

        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetComputedParameters()
        {
            // Rebuilt only after the cache was reset to null, so repeated calls return the same
            // list instance.
            if (_computedParameters == null)
            {
                _computedParameters = new List<Parameter>();
                foreach (Parameter par in _dictParameters.Values)
                {
                    if (par != null && par.IsComputed)
                    {
                        _computedParameters.Add(par);
                    }
                }

                // Sorted by Order; a stable sort keeps dictionary order for equal values.
                IEnumerable<Parameter> sortedList = _computedParameters.OrderBy(par => par.Order);
                _computedParameters = sortedList.ToList<Parameter>();
            }
            return _computedParameters;
        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetParametersList(List<String> ids)
        {
            List<Parameter> parameters = new List<Parameter>();

            // A null id list gives an empty result.
            if (ids == null) return parameters;

            foreach (String id in ids)
            {
                // GetParameter(id) throws for an unknown id, so one unregistered id ends the whole
                // call with BTException.
                Parameter par = GetParameter(id);
                if (par != null)
                    parameters.Add(par);
            }
            return parameters;
        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetLeafParameters(String leaf)
        {
            return GetParametersList(GetLeafParameterIds(leaf));
        }

        //-----------------------------------------------------------------------------
        internal List<string> GetLeafParameterIds(String leaf)
        {
            // A null, empty or unknown leaf gives a new empty list. A known leaf returns the
            // stored list, so adding to the result changes the mapping.
            if (String.IsNullOrEmpty(leaf) || !_dictLeafParameter.ContainsKey(leaf))
            {
                return new List<string>();
            }
            else
            {
                return _dictLeafParameter[leaf];
            }
        }


        //-----------------------------------------------------------------------------
        internal List<string> GetAllLeaf()
        {
            // A snapshot of the leaves registered through AddLeafParameter.
            return _dictLeafParameter.Keys.ToList();
        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetAllLinkedParamters()
        {
            if (_linkedParameters == null)
            {
                _linkedParameters = new List<Parameter>();

                foreach (Parameter par in _dictParameters.Values)
                {
                    // Null entries and parameters without a LinkedNodeId are skipped.
                    if (par != null && !String.IsNullOrEmpty(par.LinkedNodeId))
                    {
                        _linkedParameters.Add(par);
                    }
                }
            }

            return _linkedParameters;
        }


        //-----------------------------------------------------------------------------
        internal string GetNodeIdByParameterId(String parameterId)
        {
            // Both dictionary indexers throw KeyNotFoundException if the pid or its category was
            // never registered.
            String categoryId = _dictParameterIdCategoryId[parameterId];
            return GetNodeIdByCategoryId(categoryId);
        }

        //-----------------------------------------------------------------------------
        internal string GetNodeIdByCategoryId(String categoryId)
        {
            return _dictCategoryIdNodeId[categoryId];
        }

        //-----------------------------------------------------------------------------
        internal bool ExistsCategory(string cid)
        {
            return _dictCategories.ContainsKey(cid);
        }


        #endregion Parameter

        #region Node


        //-----------------------------------------------------------------------------
        internal List<Category> GetRootCategoriesByNodeId(String nodeId)
        {
            // Keeps the categories of nodeId that are flagged IsRoot, sorted by Order.
            IEnumerable<Category> outList = GetAllCategories().Where(cat => cat.Nid.Equals(nodeId) && cat.IsRoot).OrderBy(cat => cat.Order);
            return outList.ToList<Category>();
        }

        //-----------------------------------------------------------------------------
        internal DynamicNode GetDynamicNode(String nodeId)
        {
            // Returns null for an unknown or non-dynamic node id.
            if (!_dictDynamicNodes.ContainsKey(nodeId))
                return null;

            return _dictDynamicNodes[nodeId];
        }

        //-----------------------------------------------------------------------------
        internal DynamicNode GetDynamicNodeByEntityModelId(String entityModelId)
        {
            IEnumerable<DynamicNode> outList = _dictDynamicNodes.Where(dynNode => dynNode.Value.EntityModel.Id.Equals(entityModelId)).Select(dynNode => dynNode.Value);

            // Exactly one node must own the entity model id; zero or several matches both give
            // null.
            if (outList.ToList<DynamicNode>().Count != 1)
                return null;

            return outList.ToList<DynamicNode>()[0];
        }

        //-----------------------------------------------------------------------------
        internal bool ExistsNode(string nodeId)
        {
            return _dictNodes.ContainsKey(nodeId);
        }

        //-----------------------------------------------------------------------------
        internal Node GetNode(String nodeId)
        {
            if (!_dictNodes.ContainsKey(nodeId))
                return null;

            return _dictNodes[nodeId];
        }

        //-----------------------------------------------------------------------------
        internal List<Node> GetNodes()
        {
            return _dictNodes.Values.ToList();
        }

        //-----------------------------------------------------------------------------
        internal List<DynamicNode> GetGrdNodes()
        {
            // Filters _dictNodes by type, so it yields the same nodes as _dictDynamicNodes as long
            // as AddNode and RemoveNode keep them aligned.
            IEnumerable<DynamicNode> outList = GetNodes().Where(grdNode => grdNode as DynamicNode != null).Select(grdNode => grdNode as DynamicNode);

            return outList.ToList<DynamicNode>();
        }

        #endregion Node

        #region Template

        internal Template GetTemplate(string templateId)
        {
            // Returns null for an unknown template id.
            if (!_dictTemplates.ContainsKey(templateId))
                return null;

            return _dictTemplates[templateId];
        }

        internal List<Template> GetAllTemplates()
        {
            return _dictTemplates.Values.ToList();
        }


        #endregion Template


        #region Entity

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetAllParameters()
        {
            return _dictParameters.Values.ToList();
        }

        //-----------------------------------------------------------------------------
        internal List<GridCellEntity> GetAllDynamicEntityColumn()
        {
            // Collects the grid cells of every dynamic node into one new list.
            List<GridCellEntity> retLIst = new List<GridCellEntity>();

            GetAllDynamicNodes().ForEach(delegate(DynamicNode dnode)
            {
                retLIst.AddRange(dnode.GetAllGridCellEntities());
            });
            return retLIst;
        }

        //-----------------------------------------------------------------------------
        internal List<ModelEntity> GetAllModelEntities()
        {
            // Parameters come first, then grid cells; both are treated through their shared
            // ModelEntity base.
            List<ModelEntity> modelEntities = new List<ModelEntity>();

            foreach (Parameter par in GetAllParameters())
            {
                modelEntities.Add(par);
            }
            foreach (GridCellEntity par in GetAllDynamicEntityColumn())
            {
                modelEntities.Add(par);
            }

            return modelEntities;
        }

        internal List<ModelEntity> GetEntities(ModelEntityType type)
        {
            // Filters by Content.Type, with parameters ahead of grid cells in the result; every
            // entity must have non-null Content.
            IEnumerable<ModelEntity> l1 = GetAllParameters().Where(ntt => ntt.Content.Type == type).Select(ntt => ntt as ModelEntity);
            IEnumerable<ModelEntity> l2 = GetAllDynamicEntityColumn().Where(ntt => ntt.Content.Type == type).Select(ntt => ntt as ModelEntity);

            return l1.Concat<ModelEntity>(l2).ToList<ModelEntity>();
        }

        //-----------------------------------------------------------------------------
        internal List<Parameter> GetAllParameters(ModelEntityType type)
        {
            IEnumerable<Parameter> ret = GetAllParameters().Where(ntt => ntt.Content.Type == type);
            return ret.ToList();
        }

        internal List<Parameter> GetParameters(ModelEntityType type, List<String> pids)
        {
            // Keeps only the parameters of the given type whose Pid is in pids.
            IEnumerable<Parameter> pars = GetAllParameters(type).Where(par => pids.Contains(par.Pid));
            return pars.ToList<Parameter>();
        }

        internal ProjectValidity GetAllFormalErrors(int id)
        {
            // One ProjectValidity, tagged with id, collects every formal error of the model.
            ProjectValidity prjVal = new ProjectValidity(id);
            GetAllModelEntities().ForEach(delegate(ModelEntity ntt)
            {
                // Disabled entities are skipped even when they carry a validity item.
                if (ntt.FormalValidity != null && ntt.Enabled)
                    prjVal.Add(ntt.FormalValidity);
            });
            //Normalmente non effettua nessun check formale su grdControl
            GetGrdNodes().ForEach(
                                delegate(DynamicNode grdNode)
                                {
                                    // Adds whatever each dynamic node reports from
                                    // ValidateNodeContent.
                                    foreach (var item in grdNode.ValidateNodeContent())
                                    {
                                        prjVal.Add(item);
                                    }
                                });
            return prjVal;
        }

        internal List<String> GetNodeIdListFromLeaf(String leaf)
        {
            List<String> xpaths = new List<string>();
            // For a known leaf the stored list itself is returned; for an unknown leaf a new empty
            // list.
            if (_dictLeafNodeIds.ContainsKey(leaf))
            {
                xpaths = _dictLeafNodeIds[leaf];
            }
            return xpaths;
        }

        internal String GetFirstNodeIdFromLeaf(String leaf)
        {
            List<String> xpaths = GetNodeIdListFromLeaf(leaf);
            // Null when the leaf maps to no node ids.
            if (xpaths.Count == 0)
                return null;
            return xpaths[0];
        }

        internal Node GetNodeByAbsPathModelEntity(String absPath)
        {
            // Convenience overload that discards the item id.
            int id = -1;
            return GetNodeByAbsPathModelEntity(absPath, out id);
        }

        internal Node GetNodeByAbsPathModelEntity(String absPath, out int itemId)
        {
            itemId = -1;
            int outId = -1;
            DynamicNode outDynNode;
            // Grid cells are searched before parameters, so if a path matched both, the cell's
            // dynamic node is returned. For a parameter match, itemId stays -1.
            GridCellEntity cell = GetCellByAbsPathModelEntity(absPath, out outDynNode, out outId);
            if (cell != null)
            {
                itemId = outId;
                return outDynNode;
            }

            Parameter par = GetParByAbsPathModelEntity(absPath);
            if (par != null)
            {
                // The pid is resolved through its category to the owning node.
                return GetNode(GetNodeIdByParameterId(par.Pid));
            }

            return null;
        }

        internal Parameter GetParByAbsPathModelEntity(String absPath)
        {
            /// rimuovo il nome del tabPage dall'abspath
            String absPathTmp = XMLParser.RemoveTabPageName(absPath, "tabPage", "item");
            // Linear scan with exact string equality on the stripped path; the first match wins.
            List<Parameter> pars = GetAllParameters();
            foreach (Parameter par in pars)
            {
                if (absPathTmp == par.GetAbsolutePath())
                {
                    return par;
                }
            }

            return null;
        }


        internal Node GetNodeByDataSource(string dataSource)
        {
            // An empty data source matches nothing.
            if (String.IsNullOrEmpty(dataSource))
                return null;

            foreach (Node node in GetNodes())
            {
                string ds = node.GetDataSource();

                // Nodes without a data source are skipped; the first node whose data source is
                // equal is returned.
                if (!String.IsNullOrEmpty(ds) && ds.Equals(dataSource))
                    return node;
            }
            return null;
        }

        internal GridCellEntity GetCellByAbsPathModelEntity(String absPath, out DynamicNode outDynNode, out Int32 itemId)
        {
            outDynNode = null;
            itemId = -1;
            /// rimuovo il nome del tabPage dall'abspath
            String absPathTmp = XMLParser.RemoveTabPageName(absPath, "tabPage", "item");
            List<DynamicNode> nodes = GetAllDynamicNodes();
            foreach (DynamicNode node in nodes)
            {
                // Goes through every entity of every dynamic node; the first cell whose path is
                // equal sets both out values and ends the search.
                List<GridEntity> gridEntities = node.GetGridEntities(false);
                foreach (GridEntity entity in gridEntities)
                {
                    foreach (GridCellEntity cell in entity.Entities)
                    {
                        if (absPathTmp == cell.GetAbsolutePath())
                        {
                            outDynNode = node;
                            itemId = entity.Id;
                            return cell;
                        }
                    }
                }
            }
            // With no match, outDynNode stays null and itemId stays -1.
            return null;
        }

        //-----------------------------------------------------------------------------
        private void SetEntitiesStatus(EntityStatus status)
        {
            // Applies the status to parameters and grid cells alike.
            GetAllModelEntities().ForEach(
                delegate(ModelEntity par)
                {
                    par.ParameterStatus = status;
                });
        }

        //-----------------------------------------------------------------------------
        internal void ResetEntitiesStatus()
        {
            SetEntitiesStatus(EntityStatus.Ok);
        }

        //-----------------------------------------------------------------------------
        internal void ResetEntitiesStatusCheckingCustomErrorStatus()
        {
            // Entities that carry a FormalValidity keep their status; only those without one go
            // back to Ok.
            foreach (ModelEntity item in this.GetAllModelEntities())
            {
                if (item.FormalValidity == null)
                {
                    item.ParameterStatus = EntityStatus.Ok;
                }
            }
        }

        //-----------------------------------------------------------------------------
        internal void ResetModifiedValues()
        {
            // Only parameters are reset; grid cells are not touched.
            GetAllParameters().ForEach(
                delegate(Parameter par)
                {
                    par.Modified = false;
                });
        }



        #endregion Entity

        #region Dictionaries
        //-----------------------------------------------------------------------------
        internal bool AddNode(Node node)
        {
            // A duplicate nid returns false and leaves every map unchanged.
            if (_dictNodes.ContainsKey(node.Nid))
                return false;

            // Records the nid with the node id generator through SetUsedId.
            _nidGenerator.SetUsedId(node.Nid);

            _dictNodes.Add(node.Nid, node);

            if (node as DynamicNode != null)
            {
                DynamicNode n = node as DynamicNode;
                _dictDynamicNodes.Add(node.Nid, n);
                // Each entity model id can belong to one dynamic node only; Dictionary.Add throws
                // for a second one.
                _dictEntityIdNodeId.Add(n.EntityModel.Id, n.Nid);
            }
            return true;
        }

        //-----------------------------------------------------------------------------
        internal bool AddTemplate(Template template)
        {
            // A duplicate Tid returns false and is not stored.
            if (_dictTemplates.ContainsKey(template.Tid))
                return false;

            _dictTemplates.Add(template.Tid, template);
            return true;
        }


        //-----------------------------------------------------------------------------
        internal bool AddCategory(Category c)
        {
            if (_dictCategories.ContainsKey(c.Cid))
                return false;

            // Records the cid with the category id generator.
            _cidGenerator.SetUsedId(c.Cid);

            _dictCategories.Add(c.Cid, c);
            // This link is what GetNodeIdByCategoryId and GetCategoriesByNode rely on.
            _dictCategoryIdNodeId.Add(c.Cid, c.Nid);
            return true;
        }

        //-----------------------------------------------------------------------------
        internal void AddEvent(Event e)
        {
            // Duplicates are detected through Event's own Equals.
            if (_eventsList.Contains(e))
                return;

            _eventsList.Add(e);
        }

        internal void RemoveEventsByMasterNid(String masterNid)
        {
            // GetEventsByMasterNid returns a list that is already built, so removing from
            // _eventsList inside this loop is allowed.
            IEnumerable<Event> events = GetEventsByMasterNid(masterNid);
            foreach (Event ev in events)
            {
                _eventsList.Remove(ev);
            }
        }

        //-----------------------------------------------------------------------------
        private IEnumerable<Event> GetEventsByMasterNid(string masterNid)
        {
            // Only cloned events with a matching MasterNid are selected; events that were not
            // cloned are never removed by this path.
            IEnumerable<Event> retList = _eventsList.Where(ev => ev.IsCloned && !String.IsNullOrEmpty(ev.MasterNid) && ev.MasterNid.Equals(masterNid));

            return retList.ToList<Event>();
        }
        #endregion Dictionaries

        /// <summary>
        /// Copies onto the new nodes each template event whose TemplateId is among the cloned
        /// templates; the id maps let Clone point the copy at the new pids, entity ids and node
        /// ids.
        /// </summary>
        internal void CloneEvents(String masterNid, Dictionary<String, String> oldPidNewPid, Dictionary<String, String> oldEntityIdNewEntityId, Dictionary<String, String> oldTemplateIdNewTemplateId)
        {
            List<Event> clonedEvents = new List<Event>();
            foreach (Event ev in _eventsList)
            {
                if (ev.IsTemplateEvent() && oldTemplateIdNewTemplateId.Keys.Contains(ev.TemplateId))
                {
                    Event clonedEvent = ev.Clone(masterNid, oldPidNewPid, oldEntityIdNewEntityId, oldTemplateIdNewTemplateId);
                    // Events for which Clone returns null are dropped.
                    if (clonedEvent != null)
                        clonedEvents.Add(clonedEvent);
                }
            }
            //Add Volutamente elemento separato. Aggiunge degli eventi alla lista principale e ciò può impattare sul clone. (Es Clone 2 sottoalberi, dopo il primo clone, al secondo giro, dovrebbe effettuare il clone anche degli eventi generati)
            foreach (Event ev in clonedEvents)
            {
                AddEvent(ev);
            }
        }

        //-----------------------------------------------------------------------------
        internal bool AddParameter(Parameter p)
        {
            // A duplicate pid returns false without touching either map.
            if (_dictParameters.ContainsKey(p.Pid))
                return false;

            // Adds the pid-to-category link before the parameter itself, so every parameter in
            // _dictParameters can be resolved to its node.
            _dictParameterIdCategoryId.Add(p.Pid, p.Cid);
            _dictParameters.Add(p.Pid, p);
            // Clears the computed-parameter cache so the next call includes this parameter.
            _computedParameters = null;
            return true;
        }

        internal bool AddLeafParameter(string leaf, string pid)
        {
            // Null or empty arguments register nothing and return false.
            if (String.IsNullOrEmpty(leaf) || String.IsNullOrEmpty(pid))
                return false;

            //Se non ho già associato nessun parametro alla foglia .... aggiungo
            if (!_dictLeafParameter.ContainsKey(leaf))
            {
                _dictLeafParameter.Add(leaf, new List<string>() { pid });
                return true;
            }
            //Se ho già associato parametri aggiungo il parametro alla foglia solo se non già presente
            else
            {
                // Example: AddLeafParameter("x","p1") twice returns true and then false, and leaf
                // "x" keeps one entry.
                if (_dictLeafParameter[leaf].Contains(pid))
                    return false;
                _dictLeafParameter[leaf].Add(pid);
                return true;
            }
        }

        #region DataManipulation

        /// <summary>
        /// Aggiorna i valori dei parametri con i valori:
        /// Visible
        /// Value
        /// </summary>
        internal void ParameterValuesUpdate(Hashtable values, String selectedNodeId, ConvertionParameterTypes parameterTypes, out Boolean needRedraw)
        {
            // Null or empty input leaves needRedraw false and changes nothing.
            needRedraw = false;
            if (values == null || values.Count == 0)
                return;

            foreach (DictionaryEntry item in values)
            {
                // Keys are cast to string; keys that are not registered parameters are skipped
                // without error.
                Parameter parameter = GetParameter((String)item.Key, false);
                if (parameter != null)
                {
                    // verifica se il parametro ha richiesto un aggiornamento
                    if (needRedraw == false &&  GetNodeIdByParameterId(parameter.Pid).Equals(selectedNodeId))
                        needRedraw = true;

                    String value;
                    Boolean visible;
                    Boolean isAKey;
                    string unitKey;
                    string sign;
                    // needRedraw was already set before this parse, so a parameter on the selected
                    // node requests a redraw even when its value cannot be parsed.
                    if (ParseUpdateHashtableValue(item.Value, parameterTypes, out value, out visible, out isAKey, out unitKey, out sign))
                    {
                        //Aggiorno il parametro con i valori esterni
                        parameter.Visible = value != null && visible;
                        // A null value or a false visibility hides the parameter, and its stored
                        // value is then left as it was.
                        if (parameter.Visible)
                        {
                            // Compared before the new value is written; setting the localized
                            // not-set text never marks the parameter Modified.
                            if (!value.Equals(parameter.Value) && !value.Equals(Localize.GetString("GalviVex.ValueNotSet")))
                                parameter.Modified = true;

                            parameter.UnitKey = unitKey;
                            parameter.SetSign(sign);

                            // Key values go to ValueKey; others go through SetRawValue.
                            if (isAKey)
                                parameter.ValueKey = value;
                            else
                                parameter.SetRawValue(value);

                            // Runs after the value is set so the translated text follows the new
                            // value.
                            parameter.TranslateValue();
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Turns one external value into value, visibility, key flag, unit key and sign; returns
        /// false when the input is null or of an unhandled type.
        /// </summary>
        private static bool ParseUpdateHashtableValue(object inputValue, ConvertionParameterTypes parameterTypes, out String value, out Boolean visible, out Boolean isAKey, out String unitKey, out String sign)
        {
            unitKey = null;
            value = null;
            visible = false;
            isAKey = false;
            sign = null;

            if (inputValue == null)
                return false;

            if (inputValue is string)
            {
                visible = true;
                String spC = (inputValue as string);
                // Example: "12|false" gives value "12" and visible false, and "12" alone gives
                // visible true. Parts after the second are ignored, and a second part that is not
                // a boolean makes Boolean.Parse throw FormatException.
                String[] sp = spC.Split('|');
                value = sp[0];
                if (sp.Length > 1)
                    visible = Boolean.Parse(sp[1]);
                return true;
            }
            else if (inputValue is CalraVia.Core.ParametersManagement.Parameter)
            {
                CalraVia.Core.ParametersManagement.Parameter tmpParam = (inputValue as CalraVia.Core.ParametersManagement.Parameter);

                // A positive ValueKey counts as a key unless the kind is IntegerList, which always
                // goes the plain-value path.
                if ((tmpParam.ValueKey > 0) && (tmpParam.Kind != Kinds.IntegerList))
                {
                    isAKey = true;
                    value = tmpParam.ValueKey.ToString();
                }
                else
                {
                    value = tmpParam.Value == null ? null : tmpParam.Value.ToString();
                    // Unit key and sign are only taken for non-null Time values converted for the
                    // UI; a zero UnitKey or an empty Sign leaves them null.
                    if (tmpParam.Value != null && tmpParam.Kind == Kinds.Time && parameterTypes == ConvertionParameterTypes.UI)
                    {
                        if (tmpParam.UnitKey != 0)
                            unitKey = tmpParam.UnitKey.ToString();
                        if (!String.IsNullOrEmpty(tmpParam.Sign))
                            sign = tmpParam.Sign;
                    }
                }
                visible = tmpParam.Visible;

                return true;
            }
            return false;
        }

        #endregion DataManipulation

        #region UI


        /// <summary>
        /// Ordina la lista degli eventi in base al campo priority
        /// </summary>
        internal void OrderEventsByPriority()
        {
            // Replaces the list with a new sorted one; the sort is stable, so equal priorities
            // keep their insertion order.
            IEnumerable<Event> outList = _eventsList.OrderBy(e => e.Priority);
            _eventsList = outList.ToList<Event>();
        }

        internal List<Event> GetEventsToRunOnInit()
        {
            // Template events are excluded, so only events bound to concrete entities run at init.
            IEnumerable<Event> outList = _eventsList.Where(ev => ev.RunOnInit() && !(ev.IsTemplateEvent()))
                                                    .OrderBy(ev => ev.Priority);
            return outList.ToList<Event>();
        }

        internal List<Event> GetEventsByOrigin(String origin, string xmlLeaf)
        {
            // HasOrigin receives this instance so it can resolve references in the model.
            IEnumerable<Event> outList = _eventsList.Where(ev => ev.HasOrigin(origin, xmlLeaf, this))
                                                    .OrderBy(ev => ev.Priority);
            return outList.ToList<Event>();
        }

        internal List<Event> GetEventsByParameterTarget(string targetPid)
        {
            IEnumerable<Event> outList = _eventsList.Where(ev => ev.HasTargetParameter(targetPid))
                                                    .OrderBy(ev => ev.Priority);
            return outList.ToList<Event>();
        }

        internal List<Event> GetEventsByOrigin(String originEntityId, String originKey, string xmlLeaf)
        {
            // All three conditions must hold: the EntityID is equal, the event is not a template
            // event, and the origin matches.
            IEnumerable<Event> outList = _eventsList.Where(ev => (!String.IsNullOrEmpty(ev.EntityID) && ev.EntityID.Equals(originEntityId)) &&
                                                                !ev.IsTemplateEvent() &&
                                                                ev.HasOrigin(originKey, xmlLeaf, this))
                                                    .OrderBy(ev => ev.Priority);
            return outList.ToList<Event>();
        }

        internal void FillLeafNodeIdDict()
        {
            // Each leaf gets one node id per associated pid, in pid order, so duplicates appear
            // when several pids share a node.
            foreach (KeyValuePair<string, List<string>> kvp in _dictLeafParameter)
            {
                List<string> nodeIds = new List<string>();
                foreach (string pid in kvp.Value)
                {
                    // Throws KeyNotFoundException for a pid that has no registered category, so
                    // parameters must be added before this runs.
                    nodeIds.Add(GetNodeIdByParameterId(pid));
                }
                // Uses Add, so a second call without clearing throws on the first leaf that is
                // already present.
                _dictLeafNodeIds.Add(kvp.Key, nodeIds);
            }

            GetAllDynamicNodes().ForEach(
                        delegate(DynamicNode theNode)
                        {
                            List<String> xpathList = new List<String>();
                            xpathList.Add(theNode.Nid);
                            // The data source key and every directly written column leaf share
                            // this same one-element list instance.
                            _dictLeafNodeIds.Add(theNode.DataSource, xpathList);

                            foreach (GridCellEntityModel par in theNode.EntityModel.ColumnList)
                            {
                                if (par.WriteLeafDirectly)
                                    _dictLeafNodeIds.Add(par.Leaf, xpathList);
                            }
                        });
        }

        internal void FillLeafParametersDescriptionDict()
        {
            if (_dictLeafParametersDescription != null)
            {
                // The old dictionary is emptied and replaced, so this method may run again, unlike
                // FillLeafNodeIdDict.
                _dictLeafParametersDescription.Clear();
                _dictLeafParametersDescription = null;
            }

            _dictLeafParametersDescription = new Dictionary<string, List<string>>();

            foreach (KeyValuePair<string, List<string>> kvp in _dictLeafParameter)
            {
                List<string> descriptions = new List<string>();
                foreach (string pid in kvp.Value)
                {
                    // GetParameter throws if a pid in the leaf map is not registered.
                    Parameter par = GetParameter(pid);
                    if (par != null)
                        descriptions.Add(par.GetDescription());
                }
                // Goes through AddLeafDescription so that leaves also used by dynamic nodes merge
                // their texts.
                AddLeafDescription(kvp.Key, descriptions);
            }

            GetAllDynamicNodes().ForEach(
                        delegate(DynamicNode theNode)
                        {
                            List<String> entityDescriptions = new List<string>();
                            entityDescriptions.Add(theNode.EntityModel.GetDescription());
                            // The entity model's own description is filed under its data source.
                            AddLeafDescription(theNode.EntityModel.DataSource, entityDescriptions);
                            foreach (GridCellEntityModel par in theNode.EntityModel.ColumnList)
                            {
                                AddLeafDescription(par.Leaf, new List<string>() { par.GetDescription() });
                            }
                        });
        }

        private void AddLeafDescription(String leaf, List<String> descriptions)
        {
            // A null dictionary, an empty leaf or a null list is ignored.
            if (_dictLeafParametersDescription == null || String.IsNullOrEmpty(leaf) || descriptions == null)
                return;

            //Per alcune foglie la descrizione è composta anche da altri dati oltre ai parametri associatogli tramite ParLeafAssociation (Es NetPar)
            if (_dictLeafParametersDescription.ContainsKey(leaf))
            {
                _dictLeafParametersDescription[leaf].AddRange(descriptions);                
            }
            else
            {
                // The caller's list instance is stored, and later merges for the same leaf append
                // to that same list.
                _dictLeafParametersDescription.Add(leaf, descriptions);
            }
        }


        internal void ChangeLanguage()
        {            
            // Entity and template contents are translated first; the formal checks on this
            // instance then run, and only after that are the dynamic nodes' entity models
            // translated.
            TranslateModelEntities();
            TranslateTemplates();
            
            ValidatorManager.DoFormalChecks(this);

            TranslateEntityModels();            
        }

        private void TranslateEntityModels()
        {
            foreach (DynamicNode node in GetAllDynamicNodes())
            {
                // Null nodes or missing entity models are skipped.
                if (node != null && node.EntityModel != null)
                    node.EntityModel.Translate();
            }
        }

        private void TranslateModelEntities()
        {
            foreach (ModelEntity par in GetAllModelEntities())
            {
                // Entities without Content are skipped; the value is translated after the content.
                if (par != null && par.Content != null)
                {
                    par.Content.Translate();
                    par.TranslateValue();
                }
            }
        }

        private void TranslateTemplates()
        {
            foreach (Template template in GetAllTemplates())
            {
                // Template parameters get their content translated; their values are not
                // translated here.
                foreach (Parameter par in template.Parameters)
                {
                    par.Content.Translate();
                }

                if (template.Node as DynamicNode != null)
                {
                    DynamicNode grdNode = template.Node as DynamicNode;
                    // For dynamic template nodes, the content of each grid cell is translated as
                    // well.
                    IList<GridCellEntity> cells = grdNode.GetAllGridCellEntities();
                    foreach (GridCellEntity entity in cells)
                    {
                        entity.Content.Translate();
                    }
                }
            }
        }

        internal void ChangeLocParLanguage(GalviVexManager manager)
        {
            // Only the first parameter flagged LangLocalizerPar is used, and only when its content
            // is a ListContent.
            Parameter locParLang = GetLanguageLocPar();
            if (locParLang != null && locParLang.Content is ListContent)
            {
                List<ListItem> list;
                List<string> imgList;
                // The language list is parsed again with a null first argument, and both lists are
                // replaced on the content.
                XMLParametersParser.ParseList(null, out imgList, out list, Parameter.Enum_LocalizerParType.LangLocalizerPar, manager);

                (locParLang.Content as ListContent).IdImgList = imgList;
                (locParLang.Content as ListContent).List = list;
            }

        }

        private Parameter GetLanguageLocPar()
        {
            foreach (Parameter par in GetAllParameters())
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                    return par;
            }
            return null;
        }

        internal void SetLinkedEntitiesStatus(ValidityItem item)
        {
            // Items without a path change nothing.
            if (String.IsNullOrEmpty(item.AbsolutePath))
                return;

            EntityStatus statusToBeSetting = GalviVexUtility.ConvertSeverityToEntityStatus(item.Severity);

            Parameter par = GetParByAbsPathModelEntity(item.AbsolutePath);
            if (par != null)
            {
                // Merged through GetModelEntityStatus, so an Error already on the parameter
                // survives a later Warning item.
                par.ParameterStatus = Entities.GetModelEntityStatus(par.ParameterStatus, statusToBeSetting);
            }
            else
            {//Non è un parametro potrebbe essere una colonna
                DynamicNode outDynNode = null;
                int itemId = -1;
                // Falls back to grid cells; a path matching neither is ignored.
                GridCellEntity gc = GetCellByAbsPathModelEntity(item.AbsolutePath, out outDynNode, out itemId);

                if (gc != null)
                {
                    gc.ParameterStatus = Entities.GetModelEntityStatus(gc.ParameterStatus, statusToBeSetting);
                }
            }
        }


        internal bool UpdateEntityVisibility(List<GUIItemStatus> nodes, String selectedNode)
        {
            bool needRedraw = false;
            // Each id is tried both as a category id and as a parameter id, and only items whose
            // visibility really changes are counted.
            nodes.ForEach(delegate(GUIItemStatus node)
            {
                Category cat = GetCategory(node.ID);

                if (cat != null && cat.Visible != node.IsVisible)
                {
                    // A redraw is requested only when the changed category sits on the selected
                    // node.
                    if (cat.Nid.Equals(selectedNode))
                        needRedraw = true;
                    cat.Visible = node.IsVisible;
                }

                Parameter par = GetParameter(node.ID, false);

                if (par != null && par.Visible != node.IsVisible)
                {
                    // The parameter's category must be registered, or this dereferences null.
                    if (GetCategory(par.Cid).Nid.Equals(selectedNode))
                        needRedraw = true;
                    par.Visible = node.IsVisible;
                }
            });

            return needRedraw;
        }


        #endregion UI

        #region static clone
        /// <summary>
        /// Clones one template's node with fresh ids and registers it. The out maps report the new
        /// category ids, old-to-new pids, entity ids and template ids for CloneEvents.
        /// </summary>
        internal Node CreateTemplatedNode(string baseDataSource, string fatherGridEntityId, string fatherNodeId, Template t, out List<String> cids, out Dictionary<String, String> pids, out Dictionary<String, String> oldEntityIdNewEntityId, out Dictionary<String, String> oldTemplateIdNewTemplateId)
        {
            oldTemplateIdNewTemplateId = new Dictionary<string, string>();
            // The clone takes new node and entity ids from the generators.
            Node n = t.Node.CloneNode(_nidGenerator, _eidGenerator, t.Tid, baseDataSource);
            // The template id maps to the new node id; CloneEvents uses this map to find the
            // events to copy.
            oldTemplateIdNewTemplateId.Add(t.Tid, n.Nid);

            n.FatherDataSource = baseDataSource;

            if (t.Node.IsSCTemplate)
            {
                // Example: template data source "/a/b" with father entity 3 becomes
                // "/a/b/item[@id=3]" before FormatXPath. Non-SC templates keep the template's data
                // source.
                n.DataSource = Core.XML.XMLParser.FormatXPath(t.Node.DataSource + String.Format("/item[@id={0}]", fatherGridEntityId));
            }
            else
            {
                n.DataSource = t.Node.DataSource;
            }

            // The flag lets ClearDynamicNodes remove this node later.
            n.IsDynamicallyGenerated = true;
            n.FatherGridEntityId = fatherGridEntityId;
            n.FatherNodeId = fatherNodeId;
            // The return value is not checked, so a nid that is already present leaves the new
            // node unregistered.
            AddNode(n);

            if (!String.IsNullOrEmpty(fatherNodeId))
            {
                // Registers the new node as dependant of its father, which is how GetDescendants
                // finds it.
                AddNidDependantNidAssociation(fatherNodeId, new List<string>() { n.Nid });
            }

            oldEntityIdNewEntityId = new Dictionary<string, string>();
            // Dynamic nodes get no categories or parameters here; cids and pids stay empty and
            // only the entity id map is filled.
            if (n as DynamicNode != null)
            {
                cids = new List<String>();
                pids = new Dictionary<string, string>();
                DynamicNode dynNode = n as DynamicNode;
                if (t.Node as DynamicNode != null)
                {
                    oldEntityIdNewEntityId.Add((t.Node as DynamicNode).EntityModel.Id, dynNode.EntityModel.Id);
                }
            }
            else
            {
                // Static nodes get cloned categories and parameters under the new node id.
                CreateParametersAndCategoriesForStaticTemplatedNode(t, n, fatherGridEntityId, out cids, out pids);

                foreach (NodeEvent ne in n.HtNodeEvents.Values)
                {
                    foreach (Action a in ne.Actions)
                    {
                        if (a is EntityModelModifiedAction)
                        {
                            EntityModelModifiedAction eea = a as EntityModelModifiedAction;
                            // The node's EntityModelModifiedAction actions are updated with the
                            // old-to-new pid map.
                            eea.UpdInternalReferences(pids);
                        }
                    }
                }
            }
            return n;
        }

        /// <summary>
        /// Builds the root node and then one node for each direct child template. Children of child
        /// templates are not created by this method.
        /// </summary>
        internal List<Node> CreateTemplatedNodes(string baseDataSource, string fatherGridEntityId, string fatherNodeId, Template t, out List<String> cids, out Dictionary<String, String> pids, out Dictionary<String, String> oldEntityIdNewEntityId, out Dictionary<String, String> oldTemplateIdNewTemplateId)
        {
            List<Node> retList = new List<Node>();
            Node root = CreateTemplatedNode(baseDataSource, fatherGridEntityId, fatherNodeId, t, out cids, out pids, out oldEntityIdNewEntityId, out oldTemplateIdNewTemplateId);
            retList.Add(root);
            foreach (Template template in t.ChildTemplate)
            {
                List<String> childCids;
                Dictionary<String, String> childPids;
                Dictionary<String, String> childOldEntityIdNewEntityId;
                Dictionary<String, String> childOldTemplateIdNewTemplateId;
                // Child nodes hang under the root's data source and nid and have no father grid
                // entity.
                Node childNode = CreateTemplatedNode(root.GetDataSource(), null, root.Nid, template, out childCids, out childPids, out childOldEntityIdNewEntityId, out childOldTemplateIdNewTemplateId);
                cids.AddRange(childCids);
                foreach (KeyValuePair<String, String> kvp in childPids)
                {
                    // Merged with Add, so a key repeated between root and child throws
                    // ArgumentException.
                    pids.Add(kvp.Key, kvp.Value);
                }
                foreach (KeyValuePair<String, String> kvp in childOldEntityIdNewEntityId)
                {
                    oldEntityIdNewEntityId.Add(kvp.Key, kvp.Value);
                }
                foreach (KeyValuePair<String, String> kvp in childOldTemplateIdNewTemplateId)
                {
                    oldTemplateIdNewTemplateId.Add(kvp.Key, kvp.Value);
                }
                retList.Add(childNode);
            }
            return retList;
        }

        /// <summary>
        /// Clones the categories first, then for each old-to-new category pair clones that
        /// category's template parameters into the new category.
        /// </summary>
        private void CreateParametersAndCategoriesForStaticTemplatedNode(Template t, Node theNode, String fatherGridEntityId, out List<String> cids, out Dictionary<String, String> oldPidsNewPids)
        {
            Dictionary<String, String> oldNewCids = CreateCategoriesFromTemplatedNode(t, theNode.Nid);
            cids = oldNewCids.Values.ToList<String>();
            oldPidsNewPids = new Dictionary<string, string>();
            foreach (KeyValuePair<String, String> kvp in oldNewCids)
            {
                Dictionary<String, String> oldNewPids = CreateParametersFromTemplatedNode(theNode, t, kvp.Key, kvp.Value, fatherGridEntityId);
                Category c = GetCategory(kvp.Value);
                List<String> ids = oldNewPids.Values.ToList<String>();
                foreach (String pid in ids)
                {
                    // The new pids are listed as children of the new category.
                    c.AddChildParameterId(pid);
                }
                foreach (KeyValuePair<String, String> kvpPids in oldNewPids)
                {
                    oldPidsNewPids.Add(kvpPids.Key, kvpPids.Value);
                }
            }
        }

        /// <summary>
        /// Works in two passes: all categories are cloned first so every new id exists, then child
        /// links are rewritten through the old-to-new map, and only then are the clones registered.
        /// </summary>
        private Dictionary<String, String> CreateCategoriesFromTemplatedNode(Template t, String nid)
        {
            Dictionary<String, String> oldValueNewValue = new Dictionary<String, String>();

            Dictionary<String, List<String>> oldCidChildrenCids = new Dictionary<string, List<string>>();
            Dictionary<String, List<String>> oldCidChildrenPids = new Dictionary<string, List<string>>();

            Dictionary<String, Category> cloned = new Dictionary<string, Category>();

            foreach (Category c in t.Categories)
            {
                // Each clone gets a fresh cid and is bound to the new node id.
                Category newCatgory = c.Clone(_cidGenerator, nid);

                oldValueNewValue.Add(c.Cid, newCatgory.Cid);

                List<String> childCategoriesId = new List<String>();
                foreach (String cid in c.ChildCategoriesId)
                {
                    childCategoriesId.Add(cid);
                }
                oldCidChildrenCids.Add(c.Cid, childCategoriesId);

                List<String> childParametersId = new List<String>();
                foreach (String pid in c.ChildParametersId)
                {
                    childParametersId.Add(pid);
                }
                oldCidChildrenPids.Add(c.Cid, childCategoriesId);

                cloned.Add(newCatgory.Cid, newCatgory);
            }
            foreach (Category c in cloned.Values)
            {
                // Reverse lookup from the new cid back to the template cid whose child list
                // applies.
                String oldId = GetOldIdFromNewId(oldValueNewValue, c.Cid);
                List<String> childCids = oldCidChildrenCids[oldId];
                foreach (String cid in childCids)
                {
                    String newId = GetNewIdFromOldId(oldValueNewValue, cid);
                    // Every child cid must belong to this template's categories; otherwise newId
                    // is null and the lookup throws.
                    Category cCategory = cloned[newId];
                    c.AddChildCategoryId(cCategory.Cid);
                }
            }

            foreach (Category c in cloned.Values)
            {
                // Registration happens after wiring, so AddCategory stores complete categories.
                AddCategory(c);
            }

            return oldValueNewValue;
        }

        private static string GetNewIdFromOldId(Dictionary<String, String> oldValueNewValue, String oldValue)
        {
            // Returns null for an unknown old id.
            if (oldValueNewValue.ContainsKey(oldValue))
            {
                return oldValueNewValue[oldValue];
            }
            return null;
        }

        private static string GetOldIdFromNewId(Dictionary<String, String> oldValueNewValue, String newValue)
        {
            // Linear scan of the values; since generated ids are distinct, the first match is the
            // only one.
            foreach (KeyValuePair<String, String> kvp in oldValueNewValue)
            {
                if (kvp.Value.Equals(newValue))
                    return kvp.Key;
            }
            return null;
        }

        private Dictionary<String, String> CreateParametersFromTemplatedNode(Node node, Template t, String oldCid, String newCid, string fatherGridEntityId)
        {
            Dictionary<String, String> oldValueNewValue = new Dictionary<String, String>();
            foreach (Parameter p in t.Parameters)
            {
                // Only the template parameters of the given old category are cloned.
                if (p.Cid.Equals(oldCid))
                {
                    Parameter pClone = p.Clone(_pidGenerator, newCid);
                    if (t.Node.IsSCTemplate)
                    {
                        pClone.FatherDataSource = String.Empty;
                        // SC templates drop the father data source and get the item filter on
                        // their own data source, formatted the same way as the node's.
                        pClone.DataSource = Core.XML.XMLParser.FormatXPath(pClone.DataSource + String.Format("/item[@id={0}]", fatherGridEntityId));
                        pClone.IsScNode = true;
                    }
                    else
                    {
                        // For other templates the clone inherits the new node's father data
                        // source.
                        pClone.FatherDataSource = node.FatherDataSource;
                    }
                    oldValueNewValue.Add(p.Pid, pClone.Pid);
                    // AddParameter also links the new pid to newCid and clears the computed cache.
                    AddParameter(pClone);
                }
            }

            return oldValueNewValue;
        }
        #endregion

        internal List<Category> GetCategoriesByNode(string nodeId)
        {
            List<Category> outCategories = new List<Category>();
            // Scans the category-to-node map, so the cost grows with the total number of
            // categories.
            foreach (KeyValuePair<String, String> kvp in _dictCategoryIdNodeId)
            {
                String categoryId = kvp.Key;
                String c_Nid = kvp.Value;
                if (c_Nid.Equals(nodeId))
                    outCategories.Add(GetCategory(categoryId));
            }
            return outCategories;
        }

        /// <summary>
        /// Each listed pid goes through GetParameter, which throws if the parameter itself is
        /// missing.
        /// </summary>
        internal List<Parameter> GetParametersByCategory(string categoryId)
        {
            List<Parameter> outParameters = new List<Parameter>();
            foreach (KeyValuePair<String, String> kvp in _dictParameterIdCategoryId)
            {
                String pid = kvp.Key;
                String cid = kvp.Value;
                if (cid.Equals(categoryId))
                    outParameters.Add(GetParameter(pid));
            }
            return outParameters;
        }

        internal void Dispose()
        {
            // Every collection is cleared and nulled, so any later call on this instance fails
            // with a null reference.
            if (_localizationStrings != null)
            {
                _localizationStrings.Clear();
                _localizationStrings = null;
            }
            if (_computedParameters != null)
            {
                _computedParameters.Clear();
                _computedParameters = null;
            }
            if (_eventsList != null)
            {
                _eventsList.Clear();
                _eventsList = null;
            }

            _dictLeafParameter.Clear();
            _dictLeafParameter = null;

            _dictCategories.Clear();
            _dictCategories = null;

            _dictParameters.Clear();
            _dictParameters = null;

            _dictCategoryIdNodeId.Clear();
            _dictCategoryIdNodeId = null;

            _dictParameterIdCategoryId.Clear();
            _dictParameterIdCategoryId = null;

            _dictNodes.Clear();
            _dictNodes = null;

            _dictDynamicNodes.Clear();
            _dictDynamicNodes = null;

            _dictTemplates.Clear();
            _dictTemplates = null;

            _dictLeafNodeIds.Clear();
            _dictLeafNodeIds = null;

            _dictEntityNodeNewNode.Clear();
            _dictEntityNodeNewNode = null;

            if (_dictLeafParametersDescription != null)
            {
                _dictLeafParametersDescription.Clear();
                _dictLeafParametersDescription = null;
            }

            if (_dictEntityIdNodeId != null)
            {
                _dictEntityIdNodeId.Clear();
                _dictEntityIdNodeId = null;
            }

            if (_linkedParameters != null)
            {
                _linkedParameters.Clear();
                _linkedParameters = null;
            }

            _pidGenerator = null;
            _nidGenerator = null;
            _eidGenerator = null;
            _cidGenerator = null;

            // Forces a full garbage collection once all references are released.
            GC.Collect();
        }

        #region Helpers

        internal List<GridEntity> GetGridEntitiesByEntityTypeId(String entityTypeId)
        {
            // Throws KeyNotFoundException for an unknown entity type id.
            String nodeId = _dictEntityIdNodeId[entityTypeId];
            DynamicNode node = GetDynamicNode(nodeId);
            // Passes true to GetGridEntities, unlike GetAllDynamicEntities.
            return node.GetGridEntities(true);
        }

        internal GridEntity GetGridEntity(String entityId, int id)
        {
            // Same lookup as above; the entity with the given id comes from the owning dynamic
            // node.
            String nodeId = _dictEntityIdNodeId[entityId];
            DynamicNode node = GetDynamicNode(nodeId);

            return node.GetEntity(id);
        }

        internal void AddEntityDynamicNodeAssociation(String entityId, String fatherNodeId, String newNodeId)
        {
            List<String> newNodeIds = new List<string>();
            newNodeIds.Add(newNodeId);
            EntityNode entNode = new EntityNode() { EntityId = entityId, FatherNodeId = fatherNodeId };

            // The same pair can collect several new node ids; each call appends one.
            if (_dictEntityNodeNewNode.ContainsKey(entNode))
            {
                _dictEntityNodeNewNode[entNode].AddRange(newNodeIds);
            }
            else
            {
                _dictEntityNodeNewNode.Add(entNode, newNodeIds);
            }
        }

        internal void RemoveEntityDynamicNodeAssociation(String entityId, String fatherNodeId)
        {
            EntityNode entNode = new EntityNode() { EntityId = entityId, FatherNodeId = fatherNodeId };

            // Removing a pair that is not present does nothing.
            _dictEntityNodeNewNode.Remove(entNode);
        }



        internal void ClearEntityDynamicNodeAssociation()
        {
            // The node id generator is replaced together with the associations.
            InitIdGenerators();
            _dictEntityNodeNewNode.Clear();
        }

        /// <summary>
        /// Reinizializza il generatore degli id dei nodi
        /// </summary>
        private void InitIdGenerators()
        {
            // The fresh IDGenerator carries none of the ids recorded through SetUsedId in AddNode.
            _nidGenerator = null;
            _nidGenerator = new IDGenerator();
        }

        internal List<String> GetAllEntityDynamicNodeValues()
        {
            // Flattens every association's node ids; duplicates are kept.
            List<String> allValues = new List<string>();
            foreach (List<String> list in _dictEntityNodeNewNode.Values)
            {
                allValues.AddRange(list);
            }
            return allValues;
        }

        internal void AddNidDependantNidAssociation(String nid, List<String> dependantNids)
        {
            // The caller's list becomes the stored list on the first add, and later adds append to
            // that same instance.
            if (_dictNidDependantNid.ContainsKey(nid))
            {
                _dictNidDependantNid[nid].AddRange(dependantNids);
            }
            else
            {
                _dictNidDependantNid.Add(nid, dependantNids);
            }
        }

        internal List<String> GetDependantNids(String nid)
        {
            // A known nid returns the stored list itself; an unknown one gets a new empty list.
            if (!_dictNidDependantNid.ContainsKey(nid))
                return new List<string>();

            return _dictNidDependantNid[nid];
        }

        internal List<String> GetLinkedNodeIds(String entityId, String fatherNodeId)
        {
            EntityNode entityNode = new EntityNode() { EntityId = entityId, FatherNodeId = fatherNodeId };

            // Returns null, not an empty list, for an unknown pair.
            if (!_dictEntityNodeNewNode.ContainsKey(entityNode))
            {
                return null;
            }
            return _dictEntityNodeNewNode[entityNode];
        }

        /// <summary>
        /// Collects direct children from both association maps and then recurses depth first,
        /// removing duplicates. Example: A has child B and B has child C, so GetDescendants("A")
        /// returns [B, C].
        /// </summary>
        internal List<String> GetDescendants(String fatherNodeId)
        {
            List<string> retIds = new List<string>();
            List<String> fatherNodeIds = new List<string>();

            EntityNode entityNode;
            foreach (KeyValuePair<EntityNode, List<String>> kvp in _dictEntityNodeNewNode)
            {
                entityNode = kvp.Key;
                if (entityNode.FatherNodeId.Equals(fatherNodeId))
                {
                    fatherNodeIds.AddRange(kvp.Value);
                }
            }

            if (_dictNidDependantNid.ContainsKey(fatherNodeId))
            {
                fatherNodeIds.AddRange(_dictNidDependantNid[fatherNodeId]);
            }

            foreach (String id in fatherNodeIds)
            {
                // Each child is added before its own descendants.
                if (!retIds.Contains(id))
                    retIds.Add(id);

                List<String> recList = GetDescendants(id);

                foreach (String recId in recList)
                {
                    if (!retIds.Contains(recId))
                        retIds.Add(recId);
                }
            }
            return retIds;
        }

        internal void RemoveNode(string nodeId)
        {
            // An unknown nid does nothing.
            if (!_dictNodes.ContainsKey(nodeId))
                return;

            _dictNodes.Remove(nodeId);
            // Removes the dynamic-node and entity-id entries too, if any.
            RemoveDynamicNode(nodeId);

            // The category list is built before any removal, so the removals below do not disturb
            // the scan.
            List<Category> categoriesList = GetCategoriesByNode(nodeId);
            foreach (Category c in categoriesList)
            {
                RemoveCategory(c.Cid);
            }

            //Il resto viene cancellato al passaggio della removecategory            

            RemoveEventsByMasterNid(nodeId);
        }

        /// <summary>
        /// Gathers the parameters of every category linked to the node.
        /// </summary>
        internal List<Parameter> GetParametersByNode(string nodeId)
        {
            List<Parameter> retValue = new List<Parameter>();
            GetCategoriesByNode(nodeId).ForEach(
                                                 delegate(Category category)
                                                 {
                                                     retValue.AddRange(GetParametersByCategory(category.Cid));
                                                 }
                                                );
            return retValue;
        }

        private void RemoveDynamicNode(string nodeId)
        {
            if (_dictDynamicNodes.ContainsKey(nodeId))
            {
                // The entity id is read before removal so its reverse entry can be removed too.
                String entityId = _dictDynamicNodes[nodeId].EntityModel.Id;
                _dictDynamicNodes.Remove(nodeId);
                _dictEntityIdNodeId.Remove(entityId);
            }
        }

        private void RemoveCategory(string cid)
        {
            if (!_dictCategories.ContainsKey(cid))
                return;

            // Child categories listed in ChildCategoriesId are not removed here; RemoveNode only
            // reaches categories whose own node id matches.
            _dictCategories.Remove(cid);

            if (_dictCategoryIdNodeId.ContainsKey(cid))
                _dictCategoryIdNodeId.Remove(cid);

            // The parameter list is built first, so RemoveParameter may change the map while this
            // loop runs.
            List<Parameter> parametersList = GetParametersByCategory(cid);
            foreach (Parameter p in parametersList)
            {
                RemoveParameter(p.Pid);
            }
        }

        private void RemoveParameter(string pid)
        {
            if (!_dictParameters.ContainsKey(pid))
                return;

            _dictParameters.Remove(pid);
            // The computed-parameter cache is cleared so it cannot return a removed parameter.
            _computedParameters = null;

            if (_dictParameterIdCategoryId.ContainsKey(pid))
                _dictParameterIdCategoryId.Remove(pid);
        }

        /// <summary>
        /// Replaces ResString values that still equal their fixed default with the localized text.
        /// Example: value and DefValFixed both "K" and Localize gives "Label", so the value becomes
        /// "Label" and the entity is returned. On a second call "Label" no longer equals the
        /// default, so nothing changes.
        /// </summary>
        internal IEnumerable<ModelEntity> SetResStringEntitiesValue()
        {
            List<ModelEntity> changedResStrings = new List<ModelEntity>();
            IEnumerable<ModelEntity> resStrings = GetModelEntitiesByType(ModelEntityType.ResString);
            foreach (ModelEntity p in resStrings)
            {
                if (p.Content != null && p.Content.DefValFixed != null && p.Content.DefValFixed.Equals(p.Value) && p.Value != Localize.GetString(p.Value))
                {
                    p.Value = Localize.GetString(p.Value);
                    changedResStrings.Add(p);
                }
            }

            return changedResStrings;
        }

        private IEnumerable<ModelEntity> GetModelEntitiesByType(ModelEntityType type)
        {
            // Every entity must have non-null Content, since Content.Type is read without a check.
            IEnumerable<ModelEntity> concatParam = GetAllModelEntities().Where(par => par.Content.Type == type);
            return concatParam.ToList();
        }

        #endregion Helpers

    }
}
