/*
 * Reads a parameter configuration XML document into an Entities model: nodes shown either as a
 * property grid or as a grid, their categories and parameters, reusable templates, declared events
 * with their conditions, and images. ParseXMLParametersFile runs the whole pass in a fixed order.
 * First it loads plugin definitions into the static BELVENEXAttributes.PluginsHelper, which
 * ParsePlugin later reads for plugin-typed entries. Then it parses nodes, categories and
 * parameters into the model, and builds leaf groups, templates, the category tree, events and
 * images on top of what is already there. Each parameter or grid column gets a Content object
 * chosen by its type attribute and filled by GetContent. Most failures surface as BTException, and
 * other exceptions are wrapped into one with a localized message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using System.Diagnostics;
using CalraVia.Core.Exceptions;
using System.Reflection;
using CalraVia.Core.Utils;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using System.Windows.Forms;
using CalraVia.GUI.Plugins.Common.Reflection;
using Action = CalraVia.GalviVex.Model.Action;

namespace CalraVia.GalviVex.Parser
{
    /// <summary>
    /// La classe gestisce il parsing del file XML delle Categorie/Parametri
    /// </summary>
    internal class XMLParametersParser
    {
        #region Costanti

        #region Comuni categorie e parametri

        /// <summary>
        /// Tag xml relativo alla categoria
        /// </summary>
        private const string _xmlCategoriesTag = "categories/category";

        /// <summary>
        /// Tag xml relativo al nodo dei parametri
        /// </summary>
        private const string _xmlNodeTag = "nodes/node";
        #endregion

        #region Comuni Parametri
        #region Attributi comuni editor parametri e grid
        /// <summary>
        /// Attributo per definire la REGEX associata al parametro
        /// </summary>
        private const string _xmlAttributesRegExp = "regExp";

        /// <summary>
        /// Attributo per definire il messaggio di errore da visualizzare nel caso in cui il parametro non superi la REGEX
        /// </summary>
        private const string _xmlAttributesRegExpMsg = "regExpMsg";
        #endregion

        #region Attributi comuni a più parametri
        /// <summary>
        /// Attributo comune a più model per gestire il tipo del parametro
        /// </summary>
        private const string _xmlDynamicnodesColumnsType = "type";

        /// <summary>
        /// Attributo di "Type" (il tipo del model) per indicare il "MODEL_TYPE.TREE"
        /// </summary>
        private const string _xmlDynamicnodesColumnsLeaf = "leaf";

        /// <summary>
        /// Attributo per gestire la localizzazione del valore
        /// </summary>
        private const string _xmlAttributesLocalize = "localize";
        /// <summary>
        /// Root attribute read only by InitRootNodeParameters into managePackageLocalization, which
        /// stays false when the attribute is absent.
        /// </summary>
        private const string _xmlAttributesManageLocalization = "manageLocalization";

        /// <summary>
        /// Attributo aggiuntivo per la proprietà filterable
        /// </summary>
        private const string _xmlAttributesFilterable = "filterable";

        /// <summary>
        /// Attributo per settae la proprietà ApplyStyle
        /// </summary>
        private const string _xmlAttributesApplystyle = "applyStyle";

        /// <summary>
        /// Attributo opzionale per definire la possibilità di spostare i TabPages. BTLinux
        /// </summary>
        private const string _xmlAttributesCanreordertabs = "canReorderTabs";

        /// <summary>
        /// Attributo opzionale per mostrare l'help dei comuni. BTLinux
        /// </summary>
        private const string _xmlAttributesShowhelp = "showHelp";

        /// <summary>
        /// Attributo usato per rendere i parametri dell'editor "aggiornabili" all'interno della configurazione BTEasy
        /// </summary>
        private const string _xmlAttributesUpdatable = "updatable";

        /// <summary>
        /// Attributo aggiuntivo per definire il tag da passare alle DataRow come TagComm
        /// </summary>
        private const string _xmlAttributesTagcom = "tagCom";
        #endregion

        #region Attributi comuni a più entità dinamiche
        /// <summary>
        /// Attributo comune a tutte le EntityDots per definire il suffisso da applicare
        /// </summary>
        private const string _xmlAttributesTagSuffix = "tagSuffix";

        /// <summary>
        /// Attributo comune a tutte le EntityDots per definire il formato del suffisso da applicare
        /// </summary>
        private const string _xmlAttributesTagSuffixFormat = "tagSuffixFormat";

        /// <summary>
        /// Attributo comune a tutte le EntityDots per definire se il suffisso da applicare va considerato come localizzabile
        /// </summary>
        private const string _xmlAttributesLocalizeTagSuffixTagSuffix = "localizeTagSuffix";
        #endregion

        #region Attributi comuni model alberatura
        /// <summary>
        /// L'attributo indica se il parametro è visibile o meno all'utente
        /// </summary>
        private const string _xmlAttributesVisible = "visible";

        /// <summary>
        /// Tag del parametro
        /// </summary>
        private const string _xmlAttributesTag = "tag";

        /// <summary>
        /// Attributo contenente la larghezza delle colonne
        /// </summary>
        private const string _xmlAttributesWidth = "width";

        /// <summary>
        /// Attributo contenente la tipologia di larghezza delle colonne, [auto,px,%]
        /// </summary>
        private const string _xmlAttributesWidthtype = "widthType";

        /// <summary>
        /// Attributo contenente il tipo di encrypt per i parametri
        /// </summary>
        private const string _xmlAttributesEncrypt = "encrypt";

        /// <summary>
        /// Attributo comune a che comunica l'utilizzo della restrizione per enum o per list
        /// </summary>
        private const string _xmlAttributesResEnum = "enum";
        #endregion
        #endregion

        #region Dynamic nodes
        /// <summary>
        /// Attributo per definire l'identificativo univoco della colonna
        /// </summary>
        private const string _xmlDynamicnodesColumnsKey = "key";

        /// <summary>
        /// Attributo per definire l'aggiuntà o la rimozione degli oggetti rappresentati
        /// </summary>
        private const string _xmlDynamicnodesAllowaddremoveitem = "allowAddOrRemoveItem";

        /// <summary>
        /// Attributo per definire la possibilità di cambiare le configurazioni
        /// </summary>
        private const string _xmlDynamicnodesIsItemManagerVisible = "isItemManagerVisible";

        /// <summary>
        /// Path XPath per il nodo di definizione dinamica
        /// </summary>
        private const string _nodesXPath = "nodes/node";
        #endregion

        #region Dynamic Nodes Columns
        /// <summary>
        /// Attributo per definire se il contenuto della colonna deve essere aggiornato dinamicamente
        /// </summary>
        private const string _xmlAttributesDynamicContent = "dynamicContent";

        /// <summary>
        /// Attributo per il parsing del default value di una colonna del nodo dinamico
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalColHighKey = "high_key";

        /// <summary>
        /// Attributo per il parsing del default value di una colonna del nodo dinamico
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalColLowKey = "low_key";

        /// <summary>
        /// Attributo per il parsing del default value di una colonna del nodo dinamico
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeCol = "columns/col";

        /// <summary>
        /// Attributo per il parsing del default value di una colonna del nodo dinamico
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalColMode = "mode";

        /// <summary>
        /// Attributo per il parsing del default value di una colonna del nodo dinamico
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalColKey = "key";

        /// <summary>
        /// Data source attribute. It is mandatory on a parameters element for static parameters;
        /// for grid nodes it may sit on the entity element instead, and ParseDynamicNode decides
        /// which one wins.
        /// </summary>
        private const string _xmlAttributeDataSource = "dataSource";

        /// <summary>
        /// Parameter attribute whose text is copied as is into Parameter.LinkedNodeId.
        /// </summary>
        private const string _xmlAttributesLinkedToNode = "linkedToNode";
        /// <summary>
        /// Its mere presence on a parameter marks the parameter as computed: ParseParameterNode
        /// then makes it read-only, forces its content type to String and lets ParseComputedInfo
        /// read the operator value.
        /// </summary>
        private const string _xmlAttributesComputedOperator = "computedOperator";

        /// <summary>
        /// Attributo per definire la gestione degli elementi
        /// </summary>
        private const string _xmlDynamicNodesTabPages = "tabPages";

        /// <summary>
        /// Attributo per definire la possibilità di spostare oggetti da un tab all'altro
        /// </summary>
        private const string _xmlDynamicNodesTabPagesAllowDragDrop = "allowDragDrop";

        /// <summary>
        /// Attributo per definire la possibilità di rinominare i tab
        /// </summary>
        private const string _xmlDynamicNodesTabPagesAllowRename = "allowRename";

        /// <summary>
        /// Attributo per definire il minimo di oggetti che devono essere presenti in un tab
        /// </summary>
        private const string _xmlDynamicNodesTabPagesMinItemsInPage = "minItemsInPage";

        /// <summary>
        /// Attributo per definire il massimo di oggetti che devono essere presenti in un tab
        /// </summary>
        private const string _xmlDynamicNodesTabPagesMaxItemsInPage = "maxItemsInPage";

        /// <summary>
        /// Attributo per il parsing del minimo di pagine in una `TabPages`
        /// </summary>
        private const string _xmlDynamicNodesTabPagesMinPages = "minPages";

        /// <summary>
        /// Attributo per il parsing del massimo di pagine in una `TabPages`
        /// </summary>
        private const string _xmlDynamicNodesTabPagesMaxPages = "maxPages";

        /// <summary>
        /// Attributo per il parsing del massimo di elementi consentiti nella dynamic grid
        /// </summary>
        private const string _xmlDynamicNodesTabPagesMaxItems = "maxItems";

        /// <summary>
        /// Attributo per il parsing del Tag "col" di una colonna della Grid dinamica
        /// </summary>
        private const string _xmlDynamicNodesColumn = "col";

        /// <summary>
        /// Attributo contenente le informazioni sulla colonna
        /// </summary>
        private const string _xmlDynamicNodesColumnsColumnName = "colName";

        /// <summary>
        /// Attributo per il parsing del Tag "Default" di una colonna della Grid dinamica
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefaultValue = "default";

        /// <summary>
        /// Attributo per il parsing del Tag "mode" del "Defaul" di una colonna della Grid dinamica
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalMode = "mode";

        ///<summary>
        ///Attributo per il parsing del Tag "Range" del "Defaul" di una colonna della Grid dinamica 
        ///</summary>
        private const string _xmlDynamicNodesColumnsDefvalRange = "range";

        /// <summary>
        /// Tag di parsing "in" di un range
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeIn = "in";

        /// <summary>
        /// Tag di parsing "msg" di un range
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeMsg = "msg";

        /// <summary>
        /// Tag di parsing "min" di un range
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeMin = "min";

        /// <summary>
        /// Tag di parsing "max" di un range
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeMax = "max";

        /// <summary>
        /// Attributo che definisce la tipologia del valore di default
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeType = "type";

        /// <summary>
        /// Attributo che definisce il valore di default
        /// </summary>
        private const string _xmlDynamicNodesColumnsDefvalRangeValue = "value";

        #endregion

        #region Static parameters
        /// <summary>
        /// Tag della sezione di definizione dei parametri statici
        /// </summary>
        private const string _xmlParametersTag = "parameters";

        /// <summary>
        /// Tag di configurazione del parametro
        /// </summary>
        private const string _xmlParameterTag = "parameter";

        /// <summary>
        /// Attributo di configurazione delle entita contenenti il path assoluto
        /// </summary>
        private const string _xmlAttributeAbsPath = "absPath";

        /// <summary>
        /// Attributo di configurazione delle entita
        /// </summary>
        private const string _xmlParameterEntity = "entity";

        /// <summary>
        /// Attributo di configurazione delle entita
        /// </summary>
        private const string _xmlAttributeLeaf = "leaf";

        /// <summary>
        /// Attributo di configurazione delle entita
        /// </summary>
        private const string _xmlAttributeValue = "value";
        #endregion

        #region BtTree parameters
        /// <summary>
        /// Node attribute. Only a value that parses as true changes anything, and then it turns tag
        /// localization on while ParseStaticNode runs.
        /// </summary>
        private const string _xmlIsLocalizerNode = "isLocalizerNode";
        #endregion

        #region PROPERTY GRID 3.0

        #region Events-Conditions parsing
        /// <summary>
        /// Single-origin event attribute holding the comparison operator. ParseConditionOperator
        /// maps it, and a spelling it does not know makes the event invalid.
        /// </summary>
        private const string _eventAttributeConditionOp = "conditionOp";
        /// <summary>
        /// Mandatory event attribute that must parse as an int. After all events are added,
        /// Entities.OrderEventsByPriority sorts them by it.
        /// </summary>
        private const string _eventAttributePriority = "priority";
        /// <summary>
        /// Single-origin form only: names what the event watches. It is required when the event has
        /// no origins/origin children.
        /// </summary>
        private const string _eventAttributeOrigin = "origin";
        /// <summary>
        /// Optional attribute on an origin's leaf child. Its text must parse as a bool, otherwise
        /// ParseOriginDynamic throws.
        /// </summary>
        private const string _eventAttributeDynamic = "dynamic";
        /// <summary>
        /// Shared "id" attribute name. It is used for nodes, categories, parameters, event
        /// declarations, entity models and images, not only for events.
        /// </summary>
        private const string _eventAttributeId = "id";
        /// <summary>
        /// Mandatory event attribute naming what the event acts on. It is also placed in error
        /// messages about origins.
        /// </summary>
        private const string _eventAttributeTarget = "target";
        /// <summary>
        /// Optional boolean. Text that does not parse is ignored, and the Event keeps its default.
        /// </summary>
        private const string _eventAttributeRecursive = "recursive";
        /// <summary>
        /// In the single-origin form this is read either from a child element, taking its InnerXml
        /// so inner markup is kept, or from an attribute; the child element takes precedence.
        /// </summary>
        private const string _eventAttributeConditionValue = "conditionValue";
        /// <summary>
        /// Read like conditionValue: a child element's InnerXml first, then the attribute. It is
        /// required for set-property-value events.
        /// </summary>
        private const string _eventAttributeTargetValue = "targetValue";
        /// <summary>
        /// Optional attribute, but when present its text must be a valid bool, otherwise parsing
        /// stops with an error.
        /// </summary>
        private const string _eventAttributeTargetLocalize = "targetLocalize";
        /// <summary>
        /// Required for change-content events. It also satisfies the rule that dynamic origins need
        /// either a template event or an entity id.
        /// </summary>
        private const string _eventAttributeEntityId = "entityId";
        /// <summary>
        /// Parsed with Enum.Parse into EventStart, which is case-sensitive and accepts
        /// comma-separated flag names. When absent, both OnInit and Runtime are set.
        /// </summary>
        private const string _eventAttributeEventStart = "startMode";
        /// <summary>
        /// Optional. Copied into Event.TemplateId without checks.
        /// </summary>
        private const string _eventAttributeTemplateId = "templateId";

        /// <summary>
        /// If an event has at least one child matching this path, the multi-origin form is used and
        /// the single-origin attributes are not read.
        /// </summary>
        private const string _pathOriginNodes = "origins/origin";

        /// <summary>
        /// Child element names inside each origin. Their InnerText is read, so any markup inside
        /// them is flattened to plain text.
        /// </summary>
        private const string _xmlTagOrigin_Type = "type";
        /// <summary>
        /// The origin's leaf child holds the watched path and is also the element that may carry
        /// the dynamic attribute.
        /// </summary>
        private const string _xmlTagOrigin_Origin = "leaf";
        private const string _xmlTagOrigin_ConditionOp = "conditionOp";
        private const string _xmlTagOrigin_ConditionValue = "conditionValue";
        /// <summary>
        /// Optional join operator, "and" or "or", linking an origin to the next one. It is required
        /// on every origin except the last.
        /// </summary>
        private const string _xmlTagOrigin_Operator = "operator";
        #endregion

        #endregion
        #endregion
        #region BTLinux GUI 3.0
        /// <summary>
        /// Parsing del file XML di configurazione
        /// </summary>
        /// <param name="e"></param>
        /// <param name="confXml"></param>
        internal static void ParseXMLParametersFile(Entities e, PGImagesContainer imageContainer, XmlDocument confXml, string exchangeFolder, bool linkedToBTTree, bool localizeTag, bool localizerIsManaged, GalviVexManager manager)
        {
            // BTExceptions from any step below pass through unchanged. Any other exception becomes
            // a BTException whose text is the localized parsing-error message followed by the
            // original message.
            try
            {
                // The root element. Every XPath used below is relative to it.
                XmlNode baseNode = confXml.DocumentElement;

                // Must run before any parameter or column is parsed. It replaces the static
                // PluginsHelper that ParsePlugin uses to resolve pluginType values.
                ParsePlugins(baseNode);

                // ParseNodes returns false only when the root has no nodes/node children. In that
                // case one implicit property-grid node with id "1" is created, and categories and
                // parameters are read directly from the root. This matches the "1" that
                // InitRootNodeParameters uses as its default selected node.
                if (!ParseNodes(baseNode, e, linkedToBTTree, localizeTag, manager))
                {
                    Node defaultNode = new Node() { Nid = "1" };
                    e.AddNode(defaultNode);
                    // Categories are added to e before parameters, because ParseParameters checks
                    // each parameter's idCat against the categories already in e and throws when
                    // one is missing.
                    ParseCategories(e, baseNode, "1", localizeTag, true);
                    ParseParameters(e, baseNode, localizeTag, true, manager);
                }

                // Groups parameters by their absolute leaf path. It needs every parameter already
                // added to e, so it follows node parsing.
                CreateLeafParamterGroups(e);

                // Templates come after nodes. An error in one template is shown in a message box
                // and that template is skipped, so the rest of the file still loads.
                ParseTemplates(baseNode, e, localizeTag, manager);

                // Links every category and parameter to its parent category, both in e and inside
                // each template, so it has to run after ParseTemplates.
                SetCategoriesParametersHierarchy(e);

                // Called only once every node, parameter and template is in e, so both lookups are
                // built from the complete model.
                e.FillLeafNodeIdDict();
                e.FillLeafParametersDescriptionDict();

                // Model-wide declarations from the event-declarations element. These are separate
                // from the per-node events that ParseNode attaches.
                ParseEvents(e, baseNode);

                // Sorting happens after every declared event has been added, so the order does not
                // depend on document order.
                e.OrderEventsByPriority();

                // Images come last. They only fill imageContainer and do not touch e.
                ParseImages(e, baseNode, imageContainer);
            }
            catch (Exception ex)
            {
                // Rethrows BTExceptions as they are, and wraps every other exception so callers
                // only have to handle BTException.
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString("err.parsXMLParsingError") + "\n" + Localize.GetString("err.exceptionMsg") + ex.Message);
            }
        }

        /// <summary>
        /// Selects every categories/category child of baseNode and stamps each with nid and its
        /// position. When addCategoriesToModel is false, e is never touched, which is why
        /// ParseTemplate can pass null for it.
        /// </summary>
        private static List<Category> ParseCategories(Entities e, XmlNode baseNode, string nid, bool localizeTag, bool addCategoriesToModel)
        {
            XmlNodeList categoriesNode = baseNode.SelectNodes(_xmlCategoriesTag);
            if (categoriesNode == null)
                throw new BTException(Localize.GetString("err.CategoriesNotFound"));

            // Order numbering restarts at 0 for each call, so the order of a category is relative
            // to the categories of its own node.
            List<Category> categories = CreateAllCategories(categoriesNode, nid, localizeTag);

            // Categories are added in document order, so a category is already in e before the
            // categories that follow it.
            if (addCategoriesToModel)
                categories.ForEach(cat => { e.AddCategory(cat); });

            return categories;
        }
        
        /// <summary>
        /// Reads the parameters element of baseNode. If there is no such element, the result is an
        /// empty list. If the element exists but has no dataSource attribute, parsing stops. When
        /// addNodesToModel is false, the list is returned before e is used, so e may be null.
        /// </summary>
        private static List<Parameter> ParseParameters(Entities e, XmlNode baseNode, bool localizeTag, bool addNodesToModel, GalviVexManager manager)
        {
            XmlNode parsNode = baseNode.SelectSingleNode(_xmlParametersTag);
            List<Parameter> listPars = new List<Parameter>();
            if (parsNode == null)
                return new List<Parameter>();

            String dataSource = String.Empty;
            XmlAttribute dataSourceAtt = parsNode.Attributes[_xmlAttributeDataSource];
            if (dataSourceAtt == null)
                throw new BTException(String.Format("Mandatory attribute {0} not found", _xmlAttributeDataSource));
            // This value is handed to every parameter parsed below. A parameter keeps it only when
            // it uses a relative leaf.
            dataSource = dataSourceAtt.Value;

            XmlNodeList parsNodes = parsNode.SelectNodes(_xmlParameterTag);
            if (parsNodes == null)
                throw new BTException("Parameter nodes not found");
            
            // Parameters are numbered 0, 1, 2, ... in document order within this element.
            listPars = GetAllParameters(parsNodes, dataSource, localizeTag, manager);

            if (!addNodesToModel)
                return listPars;

            int pcount = 0;
            foreach (Parameter p in listPars)
            {
                // The parameter is added before its category is checked, so a parameter that
                // references an unknown category is already in e when the exception is thrown; the
                // whole parse fails either way.
                e.AddParameter(p);

                // Only categories already added to e count. For a real node this means the
                // categories of any node parsed so far, including this one.
                if (!e.ExistsCategory(p.Cid))
                    throw new BTException("Parameter-referenced category not found");

                pcount++;
            }

            return listPars;
        }

        /// <summary>
        /// Turns category elements into Category objects, numbering them in the order they are met.
        /// </summary>
        private static List<Category> CreateAllCategories(XmlNodeList categoriesNodes, string nid, bool localizeTag)
        {
            List<Category> categories = new List<Category>();
            int counter = 0;

            foreach (XmlNode categoryNode in categoriesNodes)
            {
                // Only nodes named category are kept and counted. With categories a, b, c, the
                // orders are 0, 1 and 2.
                if (categoryNode.Name.Equals("category"))
                {
                    categories.Add(ParseCategoryNode(categoryNode, nid, counter++, localizeTag));
                }
            }

            return categories;
        }

        /// <summary>
        /// Returns false when there are no nodes/node elements, which tells the caller to build the
        /// implicit node instead. Otherwise each node is parsed and added to e in document order,
        /// and true is returned even if no category or parameter was found.
        /// </summary>
        private static bool ParseNodes(XmlNode rootNode, Entities e, bool linkedToBTTree, bool localizeTag, GalviVexManager manager)
        {
            XmlNodeList parsNodes = rootNode.SelectNodes(_nodesXPath);
            if (parsNodes == null || parsNodes.Count == 0)
                return false;

            foreach (XmlNode parNode in parsNodes)
            {
                // The node's own id, view mode and events come from ParseNode. Its content is read
                // below only for property-grid nodes.
                Node node = ParseNode(parNode, localizeTag, manager);
                e.AddNode(node);

                // Grid nodes keep their columns in the DynamicNode entity model built by
                // ParseDynamicNode. Only property-grid nodes read categories and parameters from
                // their own element, tagged with their Nid.
                if (!(node is DynamicNode))
                {
                    ParseCategories(e, parNode, node.Nid, localizeTag, true);
                    ParseParameters(e, parNode, localizeTag, true, manager);
                }
            }
            return true;
        }

        /// <summary>
        /// Reads Templates/Template under the root and adds each template that parses. If one
        /// template fails, the error is reported in a modal dialog and only that template is
        /// dropped, so loading continues with the next one.
        /// </summary>
        static void ParseTemplates(XmlNode rootNode, Entities e, bool localizeTag, GalviVexManager manager)
        {
            XmlNodeList templateNodes = rootNode.SelectNodes("Templates/Template");
            if (templateNodes == null || templateNodes.Count == 0)
                return;

            foreach (XmlNode tpl in templateNodes)
            {
                try
                {
                    Template template = ParseTemplate(tpl, localizeTag, manager);
                    if (template != null)
                        e.AddTemplate(template);
                }
                catch (Exception ex)
                {
                    // A BTException keeps its own message and the template's XML is appended. Any
                    // other exception is replaced by a generic text that includes the template's
                    // XML.
                    string errorMsg = ex is BTException ? string.Format("{0}\n{1}", ex.Message, tpl.OuterXml) : string.Format("Error parsing template\n '{0}'", tpl.OuterXml);
                    MessageBox.Show(errorMsg, "Template parsing error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Create a Template from its XML definition
        /// A template has a corresponding node description and zero or more 
        /// child templates that will be inserted into the node's static parameters
        /// </summary>
        /// <param name="node"></param>
        /// <param name="localizeTag"></param>
        /// <returns></returns>
        static Template ParseTemplate(XmlNode node, bool localizeTag, GalviVexManager manager)
        {
            // template_id is mandatory. Its text becomes Template.Tid, and events can refer to it
            // through their templateId.
            XmlAttribute attribute = node.Attributes["template_id"];
            if (attribute == null)
                throw new BTException(string.Format("The attribute {0} is mandatory for node {1}", "template_id", node.Name));

            string tid = attribute.Value;

            // The template's node description is its direct child named node. Without one, the
            // template is rejected.
            XmlNode nodeDescr = node.SelectSingleNode("node");
            if (nodeDescr == null)
                throw new BTException(string.Format("The subnode {0} is mandatory for Template", "node"));

            // The node description goes through the same ParseNode as top-level nodes, so its view
            // mode and its events are parsed as well.
            Node n = ParseNode(nodeDescr, localizeTag, manager);
            // Both calls pass null as the Entities and false as the add flag. They only build
            // lists, so a template's categories and parameters live only inside the Template and
            // are never checked against e.
            List<Category> cats = ParseCategories(null, nodeDescr, n.Nid, localizeTag, false);
            List<Parameter> pars = ParseParameters(null, nodeDescr, localizeTag, false, manager);

            // Categories and parameters are stored on the template.
            // SetCategoriesParametersHierarchy later links them using the template's own lookup.
            Template template = new Template() { Node = n, Tid = tid, Categories = cats, Parameters = pars };

            // process and attach subtemplates
            XmlNodeList childTemplateNodes = node.SelectNodes("Template");
            // Direct Template children are parsed recursively, so nesting depth follows the XML.
            // An exception in any child reaches ParseTemplates, which then drops the whole
            // top-level template.
            if (childTemplateNodes != null)
            {
                foreach (XmlNode tn in childTemplateNodes)
                {
                    template.AddChildTemplate(ParseTemplate(tn, localizeTag, manager));
                }
            }

            return template;
        }


        /// <summary>
        /// Parsing di un nodo
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private static Node ParseNode(XmlNode node, bool localizeTag, GalviVexManager manager)
        {
            // The view mode decides which parser builds the node. It defaults to PropertyGrid
            // whenever style/view does not say "grd".
            NodeViewMode mode = GetNodeViewMode(node);
            string nid;
            // Every node needs an id attribute. The localized error message receives the attribute
            // name.
            if (node.Attributes[_eventAttributeId] != null)
                nid = node.Attributes[_eventAttributeId].Value;
            else
                throw new BTException(string.Format(Localize.GetString("err.AttributeMandatory"), _eventAttributeId));

            Node ret = null;
            // GetNodeViewMode returns only PropertyGrid or Grid, so one of the two parsers always
            // runs.
            switch (mode)
            {
                case NodeViewMode.PropertyGrid:
                    ret = ParseStaticNode(node, nid, localizeTag, manager);
                    break;
                case NodeViewMode.Grid:
                    ret = ParseDynamicNode(node, nid, localizeTag, manager);
                    break;
            }
            if (ret != null)
            {
                // Events declared inside the node's own events element are attached after the node
                // is built. Elements that are not recognised as events do not appear in the list.
                ParseNodeEvents(node).ForEach(ev => { ret.AddEvent(ev); });
            }

            return ret;
        }


        #region Events&Conditions parsing
        /// <summary>
        /// Returns an empty list when there is no events child. Each element child is an event
        /// whose element name gives its type. Comments, text and elements with an unknown name are
        /// skipped without error.
        /// </summary>
        private static List<NodeEvent> ParseNodeEvents(XmlNode node)
        {
            XmlNode eventsNode = node.SelectSingleNode("events");
            if (eventsNode == null)
                return new List<NodeEvent>();

            List<NodeEvent> evList = new List<NodeEvent>();
            foreach (XmlNode evPar in eventsNode.ChildNodes)
            {
                // Limits the loop to elements, because ChildNodes also returns comments,
                // whitespace and text nodes.
                if (evPar.NodeType == XmlNodeType.Element)
                {
                    NodeEvent ev = ParseNodeEvent(evPar);
                    if (ev != null)
                        evList.Add(ev);
                }
            }
            return evList;
        }

        /// <summary>
        /// The element name is converted by NodeEvent.ParseEventType. An Undefined result drops the
        /// event. Otherwise every action child is parsed, and actions that cannot be built are left
        /// out.
        /// </summary>
        private static NodeEvent ParseNodeEvent(XmlNode node)
        {
            EventType ev = NodeEvent.ParseEventType(node.Name);
            if (ev == EventType.Undefined)
                return null;

            List<Action> actList = new List<Action>();
            XmlNodeList actsNode = node.SelectNodes("action");
            if (actsNode != null)
            {
                foreach (XmlNode actPar in actsNode)
                {
                    // The event type is passed on because some actions need it.
                    Action act = ParseAction(actPar, ev);
                    if (act != null)
                        actList.Add(act);
                }
            }

            return new NodeEvent() { EventType = ev, Actions = actList };
        }

        /// <summary>
        /// Builds one Action from an action element. A missing type attribute, a type that
        /// NodeEvent.ParseActionType does not know, or a known type not listed in the switch all
        /// give null, and the caller drops it.
        /// </summary>
        private static Action ParseAction(XmlNode node, EventType eType)
        {
            var typeAttrib = node.Attributes["type"];
            if (typeAttrib == null)
                return null;
            ActionType actType = NodeEvent.ParseActionType(typeAttrib.Value);
            if (actType == ActionType.Undefined)
                return null;

            Action action = null;
            // Each Action subclass receives the XmlNode and reads its own attributes.
            // LabelRefresh, HideNode and ShowNode also receive the event type.
            switch (actType)
            {
                case ActionType.AddNode:
                    action = new AddNodeAction(node);
                    break;

                case ActionType.RemoveNode:
                    action = new RemoveNodeAction(node);
                    break;

                case ActionType.LabelRefresh:
                    action = new LabelRefreshAction(node, eType);
                    break;

                case ActionType.AddOrRemoveItemToExternalEntity:
                    action = new AddOrRemoveItemToExternalEntityAction(node);
                    break;

                case ActionType.OnChangeValueLinkedColumn:
                    action = new OnChangeValueLinkedColumnAction(node);
                    break;

                case ActionType.HideNode:
                    action = new HideNodeAction(node, eType);
                    break;

                case ActionType.ShowNode:
                    action = new ShowNodeAction(node, eType);
                    break;
            }
            return action;
        }
        #endregion

        /// <summary>
        /// Parsing di un categoria
        /// </summary>
        /// <param name="catNode"></param>
        /// <returns></returns>
        private static Category ParseCategoryNode(XmlNode catNode, string nodeId, int order, bool localizeTag)
        {
            // Id categoria, dato di tipo stringa
            string cid;
            // A category must have an id. Without one, parsing stops with a fixed, non-localized
            // message.
            if (catNode.Attributes[_eventAttributeId] != null)
                cid = catNode.Attributes[_eventAttributeId].Value;
            else
                throw new BTException("Category without id");

            // Eventuale attributo per indicare se l'intera categoria è localizzabile o meno
            // Se l'attributo non è presente viene considerato il valore di default passato alla funzione
            if (catNode.Attributes[_xmlAttributesLocalize] != null)
            {
                bool bLocalCat;
                // Text that is not a valid bool leaves the inherited localizeTag unchanged, so
                // "yes" behaves as if the attribute were absent.
                if (bool.TryParse(catNode.Attributes[_xmlAttributesLocalize].Value, out bLocalCat))
                    localizeTag = bLocalCat;
            }

            // Both the tag and the TagComm localization start from the same effective value. The
            // localizeCom attribute below may change only the TagComm side.
            Category cat = new Category()
            {
                Order = order, // ordine di visualizzazione all'interno del nodo corrente
                LocalizeTag = localizeTag,
                LocalizeTagComm = localizeTag,
                Nid = nodeId,
                Cid = cid
            };

            // Custom Localize Tag per la categoria
            if (catNode.Attributes[_xmlAttributesTag] != null)
                cat.Tag = catNode.Attributes[_xmlAttributesTag].Value;

            // Custom Localize TagComm per la categoria
            if (catNode.Attributes[_xmlAttributesTagcom] != null)
                cat.TagComm = catNode.Attributes[_xmlAttributesTagcom].Value;

            // Gestione dell'attributo idCatFather
            // Se presente, la categoria sarà figlia di quella indicata, altrimenti sarà figlia del root
            if (catNode.Attributes["idCatFather"] != null)
            {
                // The father is referenced by id only. SetCategoriesParametersHierarchy later
                // looks it up in the same Entities or template and registers this category as its
                // child.
                cat.IdFather = catNode.Attributes["idCatFather"].Value;
            }
            // Attributo idCatFather non presente - La categoria è quindi la radice
            // Nota: è possibile testare se esiste un attributo con semplici controlli di confronto tra stringhe o inutilizzando il flag IsRoot
            // Si è scelto di usare il flag "IsRoot" rendendo sostanzialmente superfluo il confronto di stringhe
            else
                cat.IsRoot = true;

            // Gestione dell'attributo usePrefix (usato per evitare che le sottocategorie creino un menu a tendina che continua con la stessa profondità indentazione)
            if (catNode.Attributes["usePrefix"] != null)
            {
                // An unparsable usePrefix keeps the Category default. The prefix is read only when
                // UsePrefix ended up true, so usePrefix="false" with a prefix set ignores the
                // prefix.
                bool bPrefix;
                if (bool.TryParse(catNode.Attributes["usePrefix"].Value, out bPrefix))
                    cat.UsePrefix = bPrefix;

                if (cat.UsePrefix && catNode.Attributes["prefix"] != null)
                    cat.Prefix = catNode.Attributes["prefix"].Value;
            }

            // Gestione dell'attributo Localize per la categoria
            // N.B. viene usato a titolo di curiosità e diventa ridondante perchè localizeTag passato alla funzione
            // e cat.LocalizeTag sono lo stesso tipo di informazione
            XmlAttribute localize = catNode.Attributes[_xmlAttributesLocalize];
            if (localize != null)
            {
                bool bLocalize;
                if (bool.TryParse(localize.Value, out bLocalize))
                    cat.LocalizeTag = bLocalize;
            }
            // localizeCom overrides only LocalizeTagComm. With localize="false" and no
            // localizeCom, both flags are false. With localize="false" and localizeCom="true", the
            // tag is not localized but TagComm is.
            localize = catNode.Attributes["localizeCom"];
            if (localize != null)
            {
                bool bLocalize;
                if (bool.TryParse(localize.Value, out bLocalize))
                    cat.LocalizeTagComm = bLocalize;
            }

            // No validation happens here: duplicate ids and unknown fathers surface only when the
            // hierarchy is built.
            return cat;
        }

        /// <summary>
        /// Parsing di un parametro node statico
        /// </summary>
        /// <param name="node"></param>
        /// <param name="nid"></param>
        /// <returns></returns>
        private static Node ParseStaticNode(XmlNode node, string nid, bool localizeTag, GalviVexManager manager)
        {
            // Reads the node's parameters element. A non-empty leaf sets LeafSC. IsSCTemplate
            // becomes true only when both leaf and value are non-empty. For example, leaf="a" with
            // value="" gives LeafSC "a", an empty ValueSC and IsSCTemplate false.
            XmlNode parsNode = node.SelectSingleNode(_xmlParametersTag);
            string leaf = string.Empty;
            string value = string.Empty;
            bool isSCTemplate = false;
            XmlAttribute leafAttrNode = parsNode.Attributes[_xmlAttributeLeaf];
            if (leafAttrNode != null && !string.IsNullOrEmpty(leafAttrNode.Value))
            {
                leaf = leafAttrNode.Value;
                XmlAttribute valueAttrNode = parsNode.Attributes[_xmlAttributeValue];
                if (valueAttrNode != null && !string.IsNullOrEmpty(valueAttrNode.Value))
                {
                    value = valueAttrNode.Value;
                    isSCTemplate = true;
                }
            }

            // Only text that parses as true changes localizeTag. "false" or unparsable text leaves
            // the value passed in.
            XmlAttribute isLocalizerNodeAttrNode = node.Attributes[_xmlIsLocalizerNode];
            if (isLocalizerNodeAttrNode != null && !string.IsNullOrEmpty(isLocalizerNodeAttrNode.Value))
            {
                bool isLocNode = false;
                if (bool.TryParse(isLocalizerNodeAttrNode.Value, out isLocNode))
                {
                    if (isLocNode)
                        localizeTag = true;
                }
            }


            // The data source is mandatory for property-grid nodes. The localized error receives
            // the element name, the attribute name and the node id.
            XmlAttribute dataSourceAttrNode = parsNode.Attributes[_xmlAttributeDataSource];
            if (dataSourceAttrNode == null)
                throw new BTException(string.Format(Localize.GetString("err.AttributeMandatoryWithLeafAndNid"), _xmlParametersTag, _xmlAttributeDataSource, nid));

            string dataSource = dataSourceAttrNode.Value;

            // Categories and parameters are not part of this object; ParseNodes reads and adds
            // them to e separately.
            Node n = new Node() { Mode = NodeViewMode.PropertyGrid, Nid = nid, DataSource = dataSource, IsSCTemplate = isSCTemplate, LeafSC = leaf, ValueSC = value };
            return n;
        }

        /// <summary>
        /// Parsing di un parametro node dinamico
        /// </summary>
        /// <param name="node"></param>
        /// <param name="nid"></param>
        /// <returns></returns>
        private static DynamicNode ParseDynamicNode(XmlNode node, string nid, bool localizeTag, GalviVexManager manager)
        {
            try
            {
                // Picks the data source from either the parameters element or its entity child.
                // Only on parameters means parameters; only on entity means entity; on both with
                // an empty parameters value means entity; any other case means parameters. For
                // example, parameters dataSource="" with entity dataSource="X" gives "X". When
                // neither element has it, the result is null and an error is raised.
                XmlNode parsNode = node.SelectSingleNode(_xmlParametersTag);
                XmlNode entNode = parsNode.SelectSingleNode(_xmlParameterEntity);
                XmlAttribute dataSourceAtt = null;
                if (parsNode.Attributes[_xmlAttributeDataSource] != null && entNode.Attributes[_xmlAttributeDataSource] == null)
                {
                    dataSourceAtt = parsNode.Attributes[_xmlAttributeDataSource];
                }
                else if (parsNode.Attributes[_xmlAttributeDataSource] == null && entNode.Attributes[_xmlAttributeDataSource] != null)
                {
                    dataSourceAtt = entNode.Attributes[_xmlAttributeDataSource];
                }
                else if (parsNode.Attributes[_xmlAttributeDataSource] != null && entNode.Attributes[_xmlAttributeDataSource] != null && parsNode.Attributes[_xmlAttributeDataSource].Value == string.Empty)
                {
                    dataSourceAtt = entNode.Attributes[_xmlAttributeDataSource];
                }
                else
                {
                    dataSourceAtt = parsNode.Attributes[_xmlAttributeDataSource];
                }

                if (dataSourceAtt == null)
                    throw new BTException(Localize.GetString("err.DataSourceMandatory"));
                string dataSource = dataSourceAtt.Value;

                // Editing options come from style/editing. ParseEditing reads the attributes of
                // that node directly.
                Editing editing = ParseEditing(node.SelectSingleNode("style/editing"));
                // Columns are parsed from the entity element with the chosen data source and this
                // node's id, so every top-level column gets both.
                GridEntityModel gridEntityModel = ParseEntityModel(entNode, dataSource, nid, localizeTag, manager);


                DynamicNode n = new DynamicNode()
                {
                    Mode = NodeViewMode.Grid,
                    Nid = nid,
                    DataSource = dataSource,
                    EntityModel = gridEntityModel,
                    Editing = editing
                };

                return n;
            }
            catch (Exception ex)
            {
                // BTExceptions keep their message. Anything else becomes the localized "unable to
                // parse dynamic node" error, which does not include the original message.
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString("err.UnableParseDynamicNode"));
            }
        }

        /// <summary>
        /// Interpretazione della modalità di visualizzazione del nodo
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private static NodeViewMode GetNodeViewMode(XmlNode node)
        {
            // Formato del nodo da visualizzare nella userinterface
            XmlNode nodeFormat = node.SelectSingleNode("style/view");
            // Only the mode value "grd", after trimming and lower-casing (so " GRD " also counts),
            // selects Grid. A missing style/view element, a missing mode attribute or any other
            // value gives PropertyGrid.
            if (nodeFormat == null || nodeFormat.Attributes == null || nodeFormat.Attributes["mode"] == null || !nodeFormat.Attributes["mode"].Value.Trim().ToLower().Equals("grd"))
            {
                return NodeViewMode.PropertyGrid;
            }
            else
            {
                return NodeViewMode.Grid;
            }
        }

        /// <summary>
        /// Impostata l'alberatura per la visualizzazione delle categorie
        /// </summary>
        internal static void SetCategoriesParametersHierarchy(Entities e)
        {
            // ordinamento per albero tramite ricorsione
            e.GetAllCategories().ForEach((category) =>
            {
                // governo i padri delle categorie
                if (!category.IsRoot)
                {
                    // Non-root categories register with the category named by IdFather. The lookup
                    // result is used directly, so that father must exist in e.
                    Category parent = e.GetCategory(category.IdFather);
                    parent.AddChildCategoryId(category.Cid);
                }
            });

            // governo i padri dei parametri
            e.GetAllParameters().ForEach((par) =>
            {
                // Every parameter in e becomes a child of its Cid category. For model parameters
                // that category was already checked to exist in ParseParameters.
                Category parent = e.GetCategory(par.Cid);
                parent.AddChildParameterId(par.Pid);
            });

            // nested templates
            e.GetAllTemplates().ForEach(tpl =>
            {
                // Template categories and parameters are resolved through the template itself
                // rather than through e, so their fathers and categories must be declared within
                // the same template.
                tpl.Categories.ForEach((category) =>
                {
                    // governo i padri delle categorie
                    if (!category.IsRoot)
                    {
                        // Same rule as for the model: a father id that is missing from the
                        // template leaves parent without a value before it is used.
                        Category parent = tpl.GetCategory(category.IdFather);
                        parent.AddChildCategoryId(category.Cid);
                    }
                });

                // governo i padri dei parametri
                tpl.Parameters.ForEach((par) =>
                {
                    Category parent = tpl.GetCategory(par.Cid);
                    parent.AddChildParameterId(par.Pid);
                });

            });
        }

        /// <summary>
        /// Parsing dei parametri
        /// </summary>
        /// <param name="parsNodes"></param>
        /// <param name="dataSource"></param>
        /// <returns></returns>
        private static List<Parameter> GetAllParameters(XmlNodeList parsNodes, String dataSource, Boolean localizeTag, GalviVexManager manager)
        {
            // Parses parameter elements in document order and numbers them 0, 1, 2, .... The first
            // error stops the whole list.
            List<Parameter> listPar = new List<Parameter>();
            int counter = 0;

            foreach (XmlNode parNode in parsNodes)
            {
                listPar.Add(ParseParameterNode(parNode, dataSource, counter++, localizeTag, manager));
            }

            return listPar;
        }

        /// <summary>
        /// Parsing di un parametro
        /// </summary>
        /// <param name="parNode"></param>
        /// <returns></returns>
        private static Parameter ParseParameterNode(XmlNode parNode, String dataSource, int order, bool localizeTag, GalviVexManager manager)
        {
            try
            {
                // Any failure below that is not a BTException is rethrown as the localized
                // static-parameter error, with the element's XML in the message.
                if (parNode == null)
                    throw new BTException(Localize.GetString("err.ParameterNodeNull"));

                Parameter parameter = new Parameter() { Order = order };
                // The id attribute is mandatory. The error message includes the element's XML and
                // the attribute name.
                string attr = _eventAttributeId;
                // Ricerca dell'id 
                if (parNode.Attributes[attr] != null)
                    parameter.Pid = parNode.Attributes[attr].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutId"), parNode.OuterXml, attr));

                // Ricerca della categoria
                // Se non è stata trovata la categoria si interrompe 
                // il processo di analisi del file xml in quanto non si possono interpretare
                // eventuali parametri non riconosciuti
                attr = "idCat";
                // idCat is mandatory. Its value must match a category id, which ParseParameters
                // checks when parameters are added to the model.
                if (parNode.Attributes[attr] != null)
                    parameter.Cid = parNode.Attributes[attr].Value.ToString();
                else
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutAttribute"), parameter.Pid, attr));

                // Il tipo di vista del parametro
                // Se non riconosciuto viene impostato per convenzione a Undefined
                ModelEntityType modelType = ModelEntityType.Undefined;
                // A missing type means String. A type that GalviVexUtility.ConvertType cannot map
                // gives Undefined and is rejected just below with the raw type text.
                if (parNode.Attributes["type"] != null)
                    modelType = GalviVexUtility.ConvertType(parNode.Attributes["type"].Value);
                else modelType = ModelEntityType.String;

                if (modelType == ModelEntityType.Undefined)
                    throw new BTException(string.Format("The parameterType {0} is not managed", parNode.Attributes["type"].Value));

                // Optional. Copied into Parameter.Dir without interpretation.
                if (parNode.Attributes["dir"] != null)
                    parameter.Dir = parNode.Attributes["dir"].Value;

                // The localization usage attribute selects the parameter kind. For List types, a
                // language or pack kind fills the list from the manager instead of from the XML
                // list element.
                if (parNode.Attributes[Parameter.LocUsageAttr] != null && parNode.Attributes[Parameter.LocUsageAttr].Value == Parameter.LocUsageValLang)
                    parameter.IsLocalizerParameter = Parameter.Enum_LocalizerParType.LangLocalizerPar;
                else if (parNode.Attributes[Parameter.LocUsageAttr] != null && parNode.Attributes[Parameter.LocUsageAttr].Value == Parameter.LocUsageValPack)
                    parameter.IsLocalizerParameter = Parameter.Enum_LocalizerParType.PackLocalizerPar;
                else
                    parameter.IsLocalizerParameter = Parameter.Enum_LocalizerParType.NoLocalizerPar;

                // isDynEntityCol false makes GetContent read the default with
                // ParseParameterDefVal. The initial tag is null, so only a tag attribute gives the
                // content a tag.
                parameter.Content = GetContent(parNode, modelType, localizeTag, false, parameter.IsLocalizerParameter, manager, null);

                // Called once Content, with its default value, exists and before the attribute
                // flags below are applied.
                parameter.ResetToDefaultParameter();

                // Gestione dell'attributo readOnly
                if (parNode.Attributes["readOnly"] != null)
                    parameter.ReadOnly = bool.Parse(parNode.Attributes["readOnly"].Value);

                // Gestione dell'attributo mandatory
                if (parNode.Attributes["mandatory"] != null)
                    parameter.Mandatory = bool.Parse(parNode.Attributes["mandatory"].Value);

                // Gestione dell'attributo img
                if (parNode.Attributes["img"] != null)
                    parameter.Content.IdImgList.Add(parNode.Attributes["img"].Value);

                #region Visibilità parametro
                //======================================
                // VISIBILITA' PARAMETRO
                //======================================

                // L'attributo indica se il parametro è visibile o meno all'utente
                // Valore di default
                parameter.Visible = true;
                // Visible defaults to true. Like readOnly, mandatory and enabled, it uses
                // bool.Parse, so any non-boolean text throws, and the catch below turns that into
                // the parameter error.
                if (parNode.Attributes[_xmlAttributesVisible] != null)
                    parameter.Visible = bool.Parse(parNode.Attributes[_xmlAttributesVisible].Value);

                #endregion

                #region Configurazione dei Path del parametro

                // RelativeLeaf is set only when GetContent found a leaf attribute. Only such
                // parameters receive the data source.
                bool managePath = parameter.Content.RelativeLeaf != null;

                if (managePath)
                    parameter.DataSource = dataSource;

                XmlAttribute pathAttribute = parNode.Attributes[_xmlAttributeAbsPath];
                // absPath is an alternative to leaf and is stored in the same RelativeLeaf, but
                // without a data source. leaf="x" gives DataSource set and RelativeLeaf "x".
                // absPath="/a/b" alone gives RelativeLeaf "/a/b". Both together are rejected.
                if (pathAttribute != null)
                {
                    if (managePath)
                        throw new BTException(string.Format("{0} and {1} attributes cannot be present simultaneously", "leaf", _xmlAttributeAbsPath));

                    parameter.Content.RelativeLeaf = pathAttribute.Value;
                }
                #endregion

                // Analizzo le proprietà relative al comportamento di un parametro
                if (parNode.Attributes["enabled"] != null)
                    parameter.Enabled = bool.Parse(parNode.Attributes["enabled"].Value);

                // Optional. Stored as the id of the linked node.
                if (parNode.Attributes[_xmlAttributesLinkedToNode] != null)
                    parameter.LinkedNodeId = parNode.Attributes[_xmlAttributesLinkedToNode].Value.ToString();

                // A computed parameter is always read-only with String content, whatever readOnly
                // or type said earlier, because this block runs last.
                if (parNode.Attributes[_xmlAttributesComputedOperator] != null)
                {
                    parameter.IsComputed = true;
                    parameter.ReadOnly = true;
                    parameter.Content.Type = ModelEntityType.String;
                    // Any problem here, including a missing computedValues attribute, comes back
                    // as the ComputedAttributeNotValid BTException.
                    ParseComputedInfo(parNode, parameter);
                }

                return parameter;
            }
            catch (Exception ex)
            {
                // BTExceptions keep their specific message. Other exceptions, such as a
                // FormatException from bool.Parse, become the generic error showing the element's
                // XML.
                if (ex is BTException)
                    throw ex;
                else throw new BTException(string.Format(Localize.GetString("err.UnableParseStaticParameterNode"), parNode.OuterXml));
            }
        }

        /// <summary>
        /// Recupera il valore dell'attributo Range definito nel Default value pr
        /// </summary>
        /// <param name="parNode">attributo "default"</param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        internal static void ParseNumericRange(XmlNode parNode, out int min, out int max)
        {
            // Reads min and max from the range child with Int32.Parse. Text that is not an integer
            // throws FormatException or OverflowException rather than a BTException.
            XmlNode list = parNode.SelectSingleNode(_xmlDynamicNodesColumnsDefvalRange);

            if (list == null)
                throw new BTException("Parameter of type range without range definition");

            // Both bounds are mandatory and are handed to RangeContent.SetRange exactly as
            // written.
            if (list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin] != null)
                min = Int32.Parse(list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin].Value);
            else
                throw new BTException("Invalid range, min value not specified");

            if (list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax] != null)
                max = Int32.Parse(list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax].Value);
            else
                throw new BTException("Invalid range, max value not specified");
        }

        /// <summary>
        /// Builds the ComputedInfo of a parameter from the computedOperator attribute. The caller
        /// reaches this only when that attribute exists. Every exception, whatever its cause, is
        /// replaced by the same localized BTException.
        /// </summary>
        internal static void ParseComputedInfo(XmlNode node, Parameter p)
        {
            try
            {
                ComputedInfo info = new ComputedInfo();
                // An operator value that ConvertOperatorType does not map to concat, sum or diff
                // reaches the default branch and fails.
                info.ComputedOperator = ComputedInfo.ConvertOperatorType(node.Attributes[_xmlAttributesComputedOperator].Value);

                switch (info.ComputedOperator)
                {
                    case ComputedOperatorType.concat:
                        // Opzionale
                        if (node.Attributes["prefix"] != null)
                            info.Prefix = node.Attributes["prefix"].Value;

                        //Opzionale
                        if (node.Attributes["suffix"] != null)
                            info.Suffix = node.Attributes["suffix"].Value;

                        // concat alone reads prefix, suffix and concatenationString. All three are
                        // optional and keep the ComputedInfo defaults when absent.
                        if (node.Attributes["concatenationString"] != null)
                            info.ConcatenationString = node.Attributes["concatenationString"].Value;

                        // Obbligatorio
                        info.Parameters = node.Attributes["computedValues"].Value.Split(';');
                        // computedValues is split on ';'. "p1;p2;p3" gives three entries, and
                        // "p1;;p2" keeps an empty middle entry.
                        break;

                    case ComputedOperatorType.sum:
                        // Obbligatorio
                        info.Parameters = node.Attributes["computedValues"].Value.Split(';');
                        break;

                    case ComputedOperatorType.diff:
                        // Obbligatorio
                        info.Parameters = node.Attributes["computedValues"].Value.Split(';');
                        break;

                    default:
                        throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
                }
                p.ComputedInfo = info;
            }
            catch (Exception ex)
            {
                throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
            }
        }

        /// <summary>
        /// Parsing dei dati di una lista
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="idImgList"></param>
        /// <param name="listItems"></param>
        internal static void ParseList(XmlNode parNode, out List<string> idImgList, out List<ListItem> listItems, Parameter.Enum_LocalizerParType localizationType, GalviVexManager manager)
        {
            // Both outputs are always non-null on return. For localizer parameters the image list
            // stays empty.
            idImgList = new List<string>();
            listItems = new List<ListItem>(); // Inizializzo la lista

            // Only ordinary parameters read the XML list element. A language parameter takes its
            // items from the manager's language list, and a pack parameter takes them from the
            // packs of the current device language. Grid columns always pass NoLocalizerPar.
            if (localizationType == Parameter.Enum_LocalizerParType.NoLocalizerPar)
            {
                XmlNode list = parNode.SelectSingleNode("list");

                if (list == null)
                    throw new BTException("Parameter of type list without list definition");

                // Items are read in document order. A list element without list-item children
                // gives an empty list.
                XmlNodeList listItemNodes = list.SelectNodes("list-item");

                // Non ci sono elementi all'interno della lista
                if (listItemNodes == null)
                    return;

                foreach (XmlNode listItem in listItemNodes)
                {
                    string text;
                    string value;
                    if (listItem.Attributes["text"] != null)
                        text = listItem.Attributes["text"].Value;
                    else
                        throw new BTException("Invalid list-item, text not specified");

                    if (listItem.Attributes["value"] != null)
                        value = listItem.Attributes["value"].Value;
                    else
                        throw new BTException("Invalid list-item, value not specified");

                    String imgId = string.Empty;
                    if (listItem.Attributes["img"] != null)
                    {
                        imgId = listItem.Attributes["img"].Value;
                        idImgList.Add(imgId);
                    }
                    // Every item needs both text and value. The text fills the first two
                    // constructor arguments, and the image id is empty when there is no img
                    // attribute.
                    listItems.Add(new ListItem(text, text, value, false, imgId));
                }
            }
            else
            {
                if (localizationType == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                {
                    listItems = manager.GetLanguagesListItems();
                }
                else if (localizationType == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    listItems = manager.GetLangPacksListItems(manager.GetCurrentDeviceLang());
                }
            }
        }

        /// <summary>
        /// Parsing dei dati di una lista
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="idImgList"></param>
        /// <param name="listItem"></param>
        internal static void ParseTagList(XmlNode parNode, out List<string> idImgList, out List<ListItem> listItem)
        {
            // Same layout as ParseList, but with no localizer path. Errors are localized and name
            // the missing attribute.
            idImgList = new List<string>();
            listItem = new List<ListItem>(); // Inizializzo la lista

            XmlNode list = parNode.SelectSingleNode("list");

            if (list == null)
                throw new BTException("Parameter of type taglist without list definition");

            XmlNodeList listItemNodes = list.SelectNodes("list-item");

            // Non ci sono elementi all'interno della lista
            if (listItemNodes == null)
                return;

            foreach (XmlNode xmlListItem in listItemNodes)
            {
                string attr = "text";
                string text;
                if (xmlListItem.Attributes[attr] != null)
                    text = xmlListItem.Attributes[attr].Value;
                else
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), attr));

                attr = "value";
                string value;
                if (xmlListItem.Attributes[attr] != null)
                    value = xmlListItem.Attributes[attr].Value;
                else
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), attr));

                string imgId = string.Empty;
                attr = "img";
                if (xmlListItem.Attributes[attr] != null)
                {
                    imgId = xmlListItem.Attributes[attr].Value;
                    idImgList.Add(imgId);
                }

                // Uses a different ListItem constructor from ParseList, taking text and value once
                // each and passing true for the flag.
                ListItem _listItem = new ListItem(text, value, true, imgId);
                listItem.Add(_listItem);
            }
        }

        /// <summary>
        /// Parsing dei dati di una numeric list
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="listItems"></param>
        private static void ParseNumericList(XmlNode parNode, out List<ListItem> listItems)
        {
            // Builds one item per integer from min to max inclusive, with the text, key and value
            // all the same string. min 1 and max 3 give "1", "2" and "3". min greater than max
            // gives an empty list.
            listItems = new List<ListItem>(); // Inizializzo la lista

            XmlNode list = parNode.SelectSingleNode("list");

            if (list == null)
                throw new BTException("Parameter of type numeric without list definition");

            int minV;
            if (list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin] != null)
                minV = Int32.Parse(list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin].Value);
            else
                throw new BTException("Invalid numeric list, min value not specified");

            int maxV;
            if (list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax] != null)
                maxV = Int32.Parse(list.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax].Value);
            else
                throw new BTException("Invalid numeric list, max value not specified");

            listItems = new List<ListItem>();

            // The loop bound is inclusive, so min equal to max gives exactly one item.
            for (int i = minV; i <= maxV; i++)
            {
                string s = i.ToString();
                listItems.Add(new ListItem(s, s, s, false, string.Empty));
            }
        }

        /// <summary>
        /// Parsing dei dati per configurare una TrackBar
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <param name="step"></param>
        /// <param name="isPercentage"></param>
        internal static void ParseTrackbar(XmlNode parNode, out int min, out int max, out bool isPercentage, out int step, out float textValueRatio)
        {
            // Reads the params child. min, max and isPercentage are mandatory. step and
            // textValueRatio default to 1.
            XmlNode prams = parNode.SelectSingleNode("params");

            if (prams == null)
                throw new BTException("Parameter of type trackbar without params definition");

            // Di default ci si posiziona allo step 1
            step = 1;
            textValueRatio = 1;
            if (prams.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin] != null)
                min = Int32.Parse(prams.Attributes[_xmlDynamicNodesColumnsDefvalRangeMin].Value.ToString());
            else
                throw new BTException("Invalid trackbar min, min value not specified");

            if (prams.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax] != null)
                max = Int32.Parse(prams.Attributes[_xmlDynamicNodesColumnsDefvalRangeMax].Value.ToString());
            else
                throw new BTException("Invalid trackbar max, min value not specified");

            if (prams.Attributes["isPercentage"] != null)
                isPercentage = bool.Parse(prams.Attributes["isPercentage"].Value.ToString());
            else
                throw new BTException("Invalid percentage, value not specified");

            // float.Parse uses the current culture, so the decimal separator expected here follows
            // the machine's culture settings.
            if (prams.Attributes["textValueRatio"] != null)
                textValueRatio = float.Parse(prams.Attributes["textValueRatio"].Value.ToString());

            if (prams.Attributes["step"] != null)
                step = int.Parse(prams.Attributes["step"].Value.ToString());

            // textValueRatio must be at least 1: 0.5 is rejected, 1 and 10 are accepted.
            if (textValueRatio < 1.0f)
                throw new BTException("'textValueRatio' must be equal or greater than 1");

            // A ratio above 1 allows only step 1. Ratio 10 with step 1 passes; ratio 10 with step
            // 5 is rejected.
            if (textValueRatio > 1.0f && step != 1)
                throw new BTException("attributes combination not supported: 'textValueRatio > 1' and 'step != 1'");

        }

        /// <summary>
        /// Parsing dei dati di un plugin
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="pluginTypeString"></param>
        /// <param name="pluginInstance"></param>
        internal static void ParsePlugin(XmlNode parNode, out string pluginTypeString, out PluginInstance pluginInstance)
        {
            // pluginType is mandatory and is also returned as text. It is resolved through the
            // static PluginsHelper, so ParsePlugins must have run first.
            if (parNode.Attributes["pluginType"] == null)
                throw new BTException("PluginType attribute is mandatory for plugin parameters");

            pluginTypeString = parNode.Attributes["pluginType"].Value;
            PluginDefinition pluginDefine = BELVENEXAttributes.PluginsHelper.GetPluginDefinition(pluginTypeString);
            XmlNodeList pars = parNode.SelectNodes("pluginPars/par");
            // The pluginPars/par elements are handed to PluginInstance together with the helper,
            // and PluginInstance interprets them.
            pluginInstance = new PluginInstance(pluginDefine, pars, BELVENEXAttributes.PluginsHelper);

            // useSetValue is optional. Unparsable text leaves PluginUseSetValues at its default.
            bool useSetValue;
            if (parNode.Attributes["useSetValue"] != null && bool.TryParse(parNode.Attributes["useSetValue"].Value, out useSetValue))
                pluginInstance.PluginUseSetValues = useSetValue;
        }

        #endregion
        /// <summary>
        /// Groups ordinary (non-localizer) parameters that have a non-blank absolute path under
        /// that path, then orders each group by Progr.
        /// </summary>
        private static void CreateLeafParamterGroups(Entities e)
        {
            e.GetAllParameters().ForEach(p =>
            {
                if (p.IsLocalizerParameter == Parameter.Enum_LocalizerParType.NoLocalizerPar)
                {
                    // GetAbsolutePath decides the grouping key. A null or whitespace-only path
                    // leaves the parameter out of every group.
                    string par_abs_path = p.GetAbsolutePath();
                    if (par_abs_path != null && !par_abs_path.Trim().Equals(String.Empty))
                    {
                        e.AddLeafParameter(par_abs_path, p.Pid);

                        //Order the grouped parameters by progr attribute
                        List<CalraVia.GalviVex.Model.Parameter> parameters = e.GetLeafParameters(par_abs_path);
                        // Exchange sort on the list GetLeafParameters returns: each later item
                        // with a smaller Progr is swapped into the current position. For Progr
                        // [3,1,2], the first pass gives [1,3,2] and the second gives [1,2,3].
                        // Equal values are never swapped. It runs again after every addition to a
                        // group.
                        for (int right = 0; right < parameters.Count - 1; right++)
                        {
                            for (int left = right + 1; left < parameters.Count; left++)
                            {
                                CalraVia.GalviVex.Model.Parameter tmp = null;
                                if (parameters[left].Progr < parameters[right].Progr)
                                {
                                    tmp = parameters[left];
                                    parameters[left] = parameters[right];
                                    parameters[right] = tmp;
                                }
                            }
                        }
                    }
                }
            });
        }

        #region Events Parsing
        /// <summary>
        /// Reads the event-declarations element. If it is missing or has no event children, nothing
        /// is added. Each event is fully validated before e.AddEvent, and the first invalid event
        /// stops the whole file.
        /// </summary>
        private static void ParseEvents(Entities e, XmlNode rootNode)
        {
            XmlNode evRoot = rootNode.SelectSingleNode("event-declarations");

            if (evRoot == null)
                return;

            // maxCycle sets a static value on Event, so it applies to all events. int.Parse throws
            // on non-numeric text.
            if (evRoot.Attributes["maxCycle"] != null)
                CalraVia.GalviVex.Model.Event.MaxCycle = int.Parse(evRoot.Attributes["maxCycle"].Value);

            XmlNodeList evsNodes = evRoot.SelectNodes("event");
            if (evsNodes == null || evsNodes.Count == 0)
                return;

            foreach (XmlNode evNode in evsNodes)
            {
                Event evSpec = new Event();

                // Ricerca dell'id 
                XmlAttribute attrib = evNode.Attributes[_eventAttributeId];
                if (attrib == null)
                    throw new BTException(String.Format("Event node without {0} declaration", _eventAttributeId));
                evSpec.Id = attrib.Value;
                // The id is an exact, case-sensitive event name mapped by GetEventType. An unknown
                // id is an error, not a skip.
                evSpec.Type = GetEventType(evSpec.Id);
                if (evSpec.Type == CalraVia.GalviVex.Model.EventTypes.undefined)
                    throw new BTException(String.Format("Event id not correct '{0}'", evSpec.Id));

                // Priority
                attrib = evNode.Attributes[_eventAttributePriority];
                if (attrib == null)
                    throw new BTException(String.Format("Event node without {0} declaration", _eventAttributePriority));
                int p = 0;
                // priority is mandatory and must be an int. For example, "2" is accepted and
                // "high" is rejected.
                if (!int.TryParse(attrib.Value, out p))
                    throw new BTException(String.Format("Event node '{0}' attribute value not correct ({1}). It must be numeric", _eventAttributePriority, attrib.Value));
                evSpec.Priority = p;

                // Recursive
                attrib = evNode.Attributes[_eventAttributeRecursive];
                bool recursive = false;
                // recursive is optional and lenient: text that is not a bool is ignored.
                if (attrib != null && bool.TryParse(attrib.Value, out recursive))
                    evSpec.Recursive = recursive;

                // Target
                attrib = evNode.Attributes[_eventAttributeTarget];
                if (attrib == null)
                    throw new BTException(String.Format("Event node without {0} declaration", _eventAttributeTarget));
                evSpec.Target = attrib.Value;

                // Target Value
                evSpec.TargetValue = null;
                XmlAttribute xmlAtt = evNode.Attributes[_eventAttributeTargetValue];
                // A targetValue child element takes precedence over the attribute and keeps its
                // inner markup. TargetValue stays null when neither is present.
                var targetValueNode = evNode.SelectSingleNode(_eventAttributeTargetValue);
                if (targetValueNode != null)
                {
                    evSpec.TargetValue = targetValueNode.InnerXml;
                }
                else if (xmlAtt != null)
                {
                    evSpec.TargetValue = xmlAtt.Value;
                }
                // Only set-property-value events need a target value. An empty string counts as
                // present.
                if (!CheckTargetValueRequired(evSpec))
                    throw new BTException(Localize.GetString("err.Events.TargetValueRequired", evSpec.Type.ToString()));

                // Target Localize
                attrib = evNode.Attributes[_eventAttributeTargetLocalize];
                if (attrib != null)
                {
                    bool tgLocalize = false;
                    if (!bool.TryParse(attrib.Value, out tgLocalize))
                        throw new BTException(String.Format("Event node '{0}' attribute value not correct ({1}). It must be boolean", _eventAttributeTargetLocalize, attrib.Value));
                    evSpec.TargetLocalize = tgLocalize;
                }

                // Entity id
                evSpec.EntityID = null;
                // EntityID stays null unless entityId is present. Only change-content events
                // require it.
                attrib = evNode.Attributes[_eventAttributeEntityId];
                if (attrib != null)
                {
                    evSpec.EntityID = attrib.Value;
                }
                if (!CheckEntityIdRequired(evSpec))
                    throw new BTException(String.Format("entityId attribute mandatory for event {0}", evSpec.Type));

                // Template id - OPTIONAL!!
                attrib = evNode.Attributes[_eventAttributeTemplateId];
                if (attrib != null)
                {
                    evSpec.TemplateId = attrib.Value;
                }

                // ChangeContent event mandatory definition
                if (evSpec.Type == EventTypes.changeContent)
                {
                    // Content (col) mandatory for ChangeContent event
                    evSpec.ChangeContentNode = evNode.SelectSingleNode(_xmlDynamicNodesColumn);
                    // change-content events must also contain a col element. The XmlNode itself is
                    // stored for later use.
                    if (evSpec.ChangeContentNode == null)
                        throw new BTException(String.Format("col node mandatory for event {0}", evSpec.Type));
                }

                // Origini
                XmlNodeList oris = evNode.SelectNodes(_pathOriginNodes);
                //Caso con origine singola
                if (oris == null || oris.Count == 0)
                {
                    CalraVia.GalviVex.Model.EventOrigin evOrig = new CalraVia.GalviVex.Model.EventOrigin();
                    // Origin
                    attrib = evNode.Attributes[_eventAttributeOrigin];
                    if (attrib == null)
                        throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoAtt"), _eventAttributeOrigin));
                    evOrig.Origin = attrib.Value;

                    // Condition op
                    attrib = evNode.Attributes[_eventAttributeConditionOp];
                    if (attrib == null)
                        throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoAtt"), _eventAttributeConditionOp));
                    // An operator spelling that ParseConditionOperator does not know gives
                    // Undefined and is rejected with the raw text.
                    evOrig.ConditionOp = ParseConditionOperator(attrib.Value);
                    if (evOrig.ConditionOp == CalraVia.GalviVex.Model.ConditionOperator.Undefined)
                        throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoValidAtt"), _eventAttributeConditionOp, attrib.Value));

                    // Condition operator - both xml attribute and xml node
                    var xmlNode = evNode.SelectSingleNode(_eventAttributeConditionValue);
                    attrib = evNode.Attributes[_eventAttributeConditionValue];
                    if (xmlNode == null && attrib == null)
                        throw new BTException(Localize.GetString("err.Events.ConditionValueRequired"));
                    // A conditionValue child element takes precedence and its InnerXml keeps
                    // markup. Otherwise the attribute value is used.
                    evOrig.ConditionValue = xmlNode != null ? xmlNode.InnerXml : attrib.Value;

                    evSpec.Origins.Add(evOrig);
                }
                //Caso con origini multiple
                else
                {
                    // Multi-origin form: each origin element needs type, leaf, conditionOp and
                    // conditionValue children. The operator child is optional.
                    foreach (XmlNode ori in oris)
                    {
                        CalraVia.GalviVex.Model.EventOrigin evOrig = new CalraVia.GalviVex.Model.EventOrigin();
                        // Origin type
                        var oriTypeNode = ori.SelectSingleNode(_xmlTagOrigin_Type);
                        if (oriTypeNode == null)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventOriginNoTag"), _xmlTagOrigin_Type));
                        // ParseOriginType throws for anything other than parameter or leaf.
                        evOrig.OriginType = ParseOriginType(oriTypeNode.InnerText);

                        // Origin
                        var oriNode = ori.SelectSingleNode(_xmlTagOrigin_Origin);
                        if (oriNode == null)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventOriginNoTag"), _xmlTagOrigin_Origin));
                        evOrig.Origin = oriNode.InnerText;

                        // Origin dynamic (optional)
                        attrib = oriNode.Attributes[_eventAttributeDynamic];
                        if (attrib != null)
                            evOrig.IsDynamic = ParseOriginDynamic(attrib.Value);

                        // A dynamic origin is allowed only on a template event or on an event that
                        // has a non-empty entityId.
                        if (evOrig.IsDynamic && !evSpec.IsTemplateEvent() && string.IsNullOrEmpty(evSpec.EntityID))
                        {
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventOriginNoDyn"), evOrig.Origin, evSpec.Target));
                        }


                        // Origin condition op
                        var conditionOpNode = ori.SelectSingleNode(_xmlTagOrigin_ConditionOp);
                        if (conditionOpNode == null)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoOriginNode"), _xmlTagOrigin_ConditionOp));
                        evOrig.ConditionOp = ParseConditionOperator(conditionOpNode.InnerText);
                        if (evOrig.ConditionOp == CalraVia.GalviVex.Model.ConditionOperator.Undefined)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoValidNodeValue"), _xmlTagOrigin_ConditionOp, conditionOpNode.InnerText));

                        // Origin condition value
                        var conditionValueNode = ori.SelectSingleNode(_xmlTagOrigin_ConditionValue);
                        if (conditionValueNode == null)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoOriginNode"), _xmlTagOrigin_ConditionValue));
                        // Unlike the single-origin form, InnerText is used here, so any markup
                        // inside conditionValue is flattened.
                        evOrig.ConditionValue = conditionValueNode.InnerText;

                        var operatorNode = ori.SelectSingleNode(_xmlTagOrigin_Operator);
                        if (operatorNode != null)
                            evOrig.Operator = ParseOperator(operatorNode.InnerText);

                        evSpec.Origins.Add(evOrig);
                    }
                    // Every origin except the last must carry an operator. With three origins, the
                    // first two need and/or; the third may omit it.
                    for (int i = 0; i < evSpec.Origins.Count; i++)
                    {
                        if (i != evSpec.Origins.Count - 1 && evSpec.Origins[i].Operator == E_EvOriginOperator.NotSetted)
                            throw new BTException(String.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventNoOperatorNode"), evSpec.Origins[i].Origin, evSpec.Target));
                    }
                }

                // Defaults to both start flags. A startMode value must name EventStart members
                // with exact case, for example "OnInit" or "OnInit, Runtime"; anything else throws
                // ArgumentException.
                evSpec.OnlyOnInit = EventStart.OnInit | EventStart.Runtime;
                if (evNode.Attributes[_eventAttributeEventStart] != null)
                    evSpec.OnlyOnInit = (EventStart)Enum.Parse(typeof(EventStart), evNode.Attributes[_eventAttributeEventStart].Value);

                e.AddEvent(evSpec);
            }
        }

        /// <summary>
        /// Matching is case-insensitive, and each operator accepts a symbol and word aliases. "GET"
        /// becomes "get", which means greater-or-equal, and "let" means less-or-equal. Unknown text
        /// returns Undefined so callers can reject it.
        /// </summary>
        private static CalraVia.GalviVex.Model.ConditionOperator ParseConditionOperator(string condOpStr)
        {
            switch (condOpStr.ToLower())
            {
                case "=":
                case "equal":
                    return CalraVia.GalviVex.Model.ConditionOperator.Equal;
                case "!=":
                case "differ":
                    return CalraVia.GalviVex.Model.ConditionOperator.NotEqual;
                case ">":
                case "greaterthan":
                case "gt":
                case "major":
                    return CalraVia.GalviVex.Model.ConditionOperator.GreaterThan;
                case "<":
                case "lessthan":
                case "lt":
                case "minor":
                    return CalraVia.GalviVex.Model.ConditionOperator.LessThan;
                case ">=":
                case "greaterorequalthan":
                case "get":
                case "majororequal":
                    return CalraVia.GalviVex.Model.ConditionOperator.GreaterEqualThan;
                case "<=":
                case "lessorequalthan":
                case "let":
                case "minororequal":
                    return CalraVia.GalviVex.Model.ConditionOperator.LessEqualThan;
                case "in":
                    return CalraVia.GalviVex.Model.ConditionOperator.In;
                case "contains":
                    return CalraVia.GalviVex.Model.ConditionOperator.ContainsStr;
                case "startwith":
                    return CalraVia.GalviVex.Model.ConditionOperator.StartWith;
                case "endwith":
                    return CalraVia.GalviVex.Model.ConditionOperator.EndWith;
                case "insiderange":
                    return CalraVia.GalviVex.Model.ConditionOperator.InsideRange;
                case "outsiderange":
                    return CalraVia.GalviVex.Model.ConditionOperator.OutsideRange;

                default:
                    return CalraVia.GalviVex.Model.ConditionOperator.Undefined;
            }
        }

        /// <summary>
        /// Case-insensitive. The parameter case comes from the _xmlParameterTag constant, so
        /// "Parameter" and "LEAF" are both accepted.
        /// </summary>
        private static CalraVia.GalviVex.Model.E_EvOriginType ParseOriginType(string originTypeStr)
        {
            switch (originTypeStr.ToLower())
            {
                case _xmlParameterTag:
                    return CalraVia.GalviVex.Model.E_EvOriginType.Parameter;
                case "leaf":
                    return CalraVia.GalviVex.Model.E_EvOriginType.Leaf;

                default:
                    throw new CalraVia.Core.Exceptions.BTException(string.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventBadOriginTypeVal"), originTypeStr));
            }
        }

        /// <summary>
        /// Strict, unlike recursive: text that is not a bool throws a localized BTException
        /// containing that text.
        /// </summary>
        private static bool ParseOriginDynamic(string dynAttVal)
        {
            bool bVal = false;
            if (!bool.TryParse(dynAttVal, out bVal))
                throw new CalraVia.Core.Exceptions.BTException(string.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventBadOriginDynVal"), dynAttVal));
            return bVal;
        }

        /// <summary>
        /// Returns false only for a set-property-value event with a null target value. Every other
        /// event type passes.
        /// </summary>
        private static bool CheckTargetValueRequired(Event e)
        {
            return !(e.Type == EventTypes.set_property_value && e.TargetValue == null);
        }
        /// <summary>
        /// Returns false only for a change-content event with a null entity id.
        /// </summary>
        private static bool CheckEntityIdRequired(Event e)
        {
            return !(e.Type == EventTypes.changeContent && e.EntityID == null);
        }


        /// <summary>
        /// Exact, case-sensitive match. The two dynamic-node ids use underscores and all the others
        /// use hyphens, so "run-enable-dynamic-node" would be rejected.
        /// </summary>
        private static EventTypes GetEventType(String id)
        {
            switch (id)
            {
                case "enable-property":
                    return CalraVia.GalviVex.Model.EventTypes.enable_property;
                case "disable-property":
                    return CalraVia.GalviVex.Model.EventTypes.disable_property;
                case "hide-property":
                    return CalraVia.GalviVex.Model.EventTypes.hide_property;
                case "show-property":
                    return CalraVia.GalviVex.Model.EventTypes.show_property;
                case "set-property-value":
                    return CalraVia.GalviVex.Model.EventTypes.set_property_value;
                case "reset-to-default":
                    return CalraVia.GalviVex.Model.EventTypes.reset_to_default;
                case "run_disable_dynamic_node":
                    return CalraVia.GalviVex.Model.EventTypes.run_disable_dynamic_node;
                case "run_enable_dynamic_node":
                    return CalraVia.GalviVex.Model.EventTypes.run_enable_dynamic_node;
                case "change-regexp":
                    return CalraVia.GalviVex.Model.EventTypes.change_regexp;
                case "change-content":
                    return CalraVia.GalviVex.Model.EventTypes.changeContent;
                case "change-range":
                    return CalraVia.GalviVex.Model.EventTypes.change_range;

                default:
                    return CalraVia.GalviVex.Model.EventTypes.undefined;
            }
        }

        /// <summary>
        /// Case-insensitive "and" or "or". Anything else throws instead of returning NotSetted.
        /// </summary>
        private static CalraVia.GalviVex.Model.E_EvOriginOperator ParseOperator(string operatorValue)
        {
            switch (operatorValue.ToLower())
            {
                case "and":
                    return CalraVia.GalviVex.Model.E_EvOriginOperator.And;
                case "or":
                    return CalraVia.GalviVex.Model.E_EvOriginOperator.Or;

                default:
                    throw new CalraVia.Core.Exceptions.BTException(string.Format(CalraVia.GalviVex.Localization.Localize.GetString("err.XmlConfFile.EventBadOperatorVal"), operatorValue));
            }
        }

        #endregion

        #region Dynamic nodes Parsing

        /// <summary>
        /// Parser per la sezione editing all'interno del tag Style
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private static Editing ParseEditing(XmlNode node)
        {
            // Every attribute is optional and keeps the Editing default when absent. Present
            // values go through bool.Parse or Int32.Parse, so malformed text fails the node.
            try
            {
                Editing editing = new Editing();

                string attr = _xmlDynamicnodesIsItemManagerVisible;
                // Ricerca dell'attributo per definire la visibilità 
                if (node.Attributes[attr] != null)
                    editing.IsItemManagerVisible = bool.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicnodesAllowaddremoveitem;
                // Ricerca dell'attributo per definire la visibilità 
                if (node.Attributes[attr] != null)
                    editing.AddOrRemoveItem = bool.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesMaxItems;
                // Ricerca dell'attributo per definire il numero massimo di oggetti
                if (node.Attributes[attr] != null)
                    editing.MaxItems = Int32.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesMaxPages;
                // Ricerca dell'attributo per definire il numero massimo di pagine
                if (node.Attributes[attr] != null)
                    editing.MaxPages = Int32.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesMinPages;
                // Ricerca dell'attributo per definire il numero minimo di pagine
                if (node.Attributes[attr] != null)
                    editing.MinPages = Int32.Parse(node.Attributes[attr].Value);

                // The tabPages child is optional. Without it, TabPages keeps its default.
                XmlNode editingNode = node.SelectSingleNode(_xmlDynamicNodesTabPages);

                if (editingNode != null)
                    editing.TabPages = ParseTabPagesEditing(editingNode);

                return editing;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// Parser per la sezione TabPagesEditing all'interno del tag Editing
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private static TabPagesEditing ParseTabPagesEditing(XmlNode node)
        {
            // Same pattern as ParseEditing: optional attributes, parsed strictly when present.
            try
            {
                TabPagesEditing tabPagesEditing = new TabPagesEditing();

                string attr = _xmlDynamicNodesTabPagesAllowDragDrop;
                // Ricerca dell'attributo per definire la possibilità di spostare gli oggetti
                if (node.Attributes[attr] != null)
                    tabPagesEditing.AllowDragDrop = bool.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesAllowRename;
                // Ricerca dell'attributo per definire la possibilità di rinominare le tabpages
                if (node.Attributes[attr] != null)
                    tabPagesEditing.AllowRename = bool.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesMinItemsInPage;
                // Ricerca dell'attributo per definire il minimo numero di oggetti per pagina
                if (node.Attributes[attr] != null)
                    tabPagesEditing.MinItemsInPage = Int32.Parse(node.Attributes[attr].Value);

                attr = _xmlDynamicNodesTabPagesMaxItemsInPage;
                // Ricerca dell'attributo per definire il massimo numero di oggetti per pagina
                if (node.Attributes[attr] != null)
                    tabPagesEditing.MaxItemsInPage = Int32.Parse(node.Attributes[attr].Value);

                return tabPagesEditing;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// Parsing del modello dell'entità di un nodo dinamico con le relative colonne
        /// </summary>
        /// <param name="node"></param>
        /// <param name="dataSource"></param>
        /// <param name="nodeId"></param>
        /// <returns></returns>
        private static GridEntityModel ParseEntityModel(XmlNode node, string dataSource, string nodeId, bool localizeTag, GalviVexManager manager)
        {
            // Builds the grid's entity model: id, tag and tagCom from the entity element, then one
            // column per col child in document order.
            try
            {
                GridEntityModel entityModel = new GridEntityModel();
                entityModel.NodeId = nodeId;
                entityModel.DataSource = dataSource;

                string attr = _eventAttributeId;
                if (node.Attributes[attr] != null)
                    entityModel.Id = node.Attributes[attr].Value;

                attr = _xmlAttributesTag;
                if (node.Attributes[attr] != null)
                    entityModel.Tag = node.Attributes[attr].Value;

                attr = _xmlAttributesTagcom;
                if (node.Attributes[attr] != null)
                    entityModel.TagCom = node.Attributes[attr].Value;

                // order is shared by reference with ManageCustomColumns, so extra columns take the
                // next numbers. Columns A, B (HVAC) and C give A 0, B 1, B_area 2, B_deviceAddress
                // 3 and C 4.
                int order = 0;
                foreach (XmlNode colNode in node.SelectNodes(_xmlDynamicNodesColumn))
                {
                    // The entity model's id is passed as the column's entity type id, together
                    // with the node's data source and id.
                    GridCellEntityModel column = ParseEntityColumnModel(colNode, dataSource, nodeId, entityModel.Id, order++, localizeTag, manager);
                    entityModel.ColumnList.Add(column);
                    if (column.IsCustomCell)
                    {
                        IEnumerable<GridCellEntityModel> newColumns;
                        // The extra columns are inserted right after their custom column, so
                        // ColumnList order matches the order values.
                        ManageCustomColumns(colNode, ref order, column, out newColumns);
                        entityModel.ColumnList.AddRange(newColumns);
                    }
                }

                return entityModel;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// Crea le colonne aggiuntive richieste da una colonna custom (indirizzo HVAC: area e indirizzo dispositivo)
        /// </summary>
        /// <param name="node"></param>
        /// <param name="order"></param>
        /// <param name="customColumnEntityModel"></param>
        /// <param name="newColumns"></param>
        private static void ManageCustomColumns(XmlNode node, ref int order, GridCellEntityModel customColumnEntityModel, out IEnumerable<GridCellEntityModel> newColumns)
        {
            // Returns an empty list for anything but HVACAddress content. For an HVAC column it
            // adds an area column and a device-address column.
            newColumns = new List<GridCellEntityModel>();

            if (customColumnEntityModel.Content.Type != ModelEntityType.HVACAddress)
                return;

            string areaTag;
            string deviceAddressTag;
            ParseHvacAddressNode(node, out areaTag, out deviceAddressTag);

            GridCellEntityModel areaColumn = new GridCellEntityModel();
            // Keys come from the custom column's key. "addr" gives "addr_area" and
            // "addr_deviceAddress".
            areaColumn.Key = string.Format("{0}_area", customColumnEntityModel.Key);
            areaColumn.Content = new ListContent(ModelEntityType.NumericList);
            (areaColumn.Content as ListContent).SetRange(1, 99);
            (areaColumn.Content as ListContent).CreateNumericListItems();
            areaColumn.Content.Tag = areaTag;
            areaColumn.WriteLeafDirectly = false;
            areaColumn.Order = order++;
            areaColumn.Content.LocalizeTag = true;
            areaColumn.Content.LocalizeTagComm = true;
            areaColumn.Content.DefValFixed = "1";
            areaColumn.IsPartOf = true;

            GridCellEntityModel deviceAddressColumn = new GridCellEntityModel();
            deviceAddressColumn.Key = string.Format("{0}_deviceAddress", customColumnEntityModel.Key);
            deviceAddressColumn.Content = new ListContent(ModelEntityType.NumericList);
            (deviceAddressColumn.Content as RangeContent).SetRange(1, 99);
            (deviceAddressColumn.Content as ListContent).CreateNumericListItems();
            deviceAddressColumn.Content.Tag = deviceAddressTag;
            deviceAddressColumn.WriteLeafDirectly = false;
            deviceAddressColumn.Order = order++;
            deviceAddressColumn.Content.LocalizeTag = true;
            deviceAddressColumn.Content.LocalizeTagComm = true;
            deviceAddressColumn.Content.DefValFixed = "1";
            deviceAddressColumn.IsPartOf = true;

            // The HVAC content keeps both keys so it can find its two component columns later.
            newColumns = new List<GridCellEntityModel>() { areaColumn, deviceAddressColumn };

            (customColumnEntityModel.Content as HvacContent).AreaKey = areaColumn.Key;
            (customColumnEntityModel.Content as HvacContent).DeviceAddressKey = deviceAddressColumn.Key;
        }

        /// <summary>
        /// Parsing dei tag di area e indirizzo dispositivo di una colonna HvacAddress
        /// </summary>
        /// <param name="node"></param>
        /// <param name="areaTag"></param>
        /// <param name="deviceAddressTag"></param>
        private static void ParseHvacAddressNode(XmlNode node, out string areaTag, out string deviceAddressTag)
        {
            // Both area and deviceAddress children are required. A missing child makes the access
            // below throw, and the catch turns that into one generic BTException. A missing
            // colName leaves that tag null.
            areaTag = null;
            deviceAddressTag = null;
            try
            {
                XmlNode areaNode = node.SelectSingleNode("area");
                XmlNode deviceAddressNode = node.SelectSingleNode("deviceAddress");

                XmlAttribute colName = areaNode.Attributes[_xmlDynamicNodesColumnsColumnName];
                if (colName != null)
                    areaTag = colName.Value;

                colName = deviceAddressNode.Attributes[_xmlDynamicNodesColumnsColumnName];
                if (colName != null)
                    deviceAddressTag = colName.Value;
            }
            catch
            {
                throw new BTException("HvacAddress column definition not correct!");
            }
        }

        /// <summary>
        /// Crea il contenuto adatto al tipo di modello
        /// </summary>
        /// <param name="modelEntityType"></param>
        /// <returns></returns>
        private static Content ParseContent(ModelEntityType modelEntityType)
        {
            // Picks the Content subclass from the model type. Every type not listed, such as
            // String, gets GenericContent carrying that type.
            switch (modelEntityType)
            {
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    return new ListContent(modelEntityType);
                case ModelEntityType.Plugin:
                    return new PluginContent();
                case ModelEntityType.NumericRange:
                    return new RangeContent();
                case ModelEntityType.TrackBar:
                    return new TrackBarContent();
                case ModelEntityType.HVACAddress:
                    return new HvacContent();
                default:
                    return new GenericContent(modelEntityType);
            }
        }

        /// <summary>
        /// Parsing del tag di definizione delle colonne di una dynamic table
        /// </summary>
        /// <param name="parNode"></param>
        /// <param name="modelEntityType"></param>
        /// <param name="localizeTag"></param>
        /// <param name="isDynEntityCol"></param>
        /// <param name="localizationType"></param>
        /// <param name="manager"></param>
        /// <param name="tag"></param>
        private static Content GetContent(XmlNode parNode, ModelEntityType modelEntityType, Boolean localizeTag, bool isDynEntityCol, Parameter.Enum_LocalizerParType localizationType, GalviVexManager manager, string tag)
        {
            // Builds a Content for a parameter or a column. Common attributes are read first, then
            // the default value, then the type-specific data: list items, plugin, range, trackbar
            // or the encrypt flag.
            Content Content = ParseContent(modelEntityType);

            #region Comune a tutti i controlli

            // Start from the caller's tag: null for parameters and the model's ColumnTag for
            // columns. A tag attribute overrides it.
            Content.Tag = tag;
            Content.LocalizeTag = localizeTag;
            Content.LocalizeTagComm = localizeTag;

            // localize and localizeCom override the inherited flag separately. Unparsable text
            // keeps the inherited value.
            XmlAttribute localize = parNode.Attributes[_xmlAttributesLocalize];
            bool bLocalize;
            if (localize != null && bool.TryParse(localize.Value, out bLocalize))
                Content.LocalizeTag = bLocalize;
            localize = parNode.Attributes["localizeCom"];
            if (localize != null && bool.TryParse(localize.Value, out bLocalize))
                Content.LocalizeTagComm = bLocalize;

            if (parNode.Attributes[_xmlAttributesTag] != null)
                Content.Tag = parNode.Attributes[_xmlAttributesTag].Value;

            if (parNode.Attributes[_xmlAttributesTagcom] != null)
                Content.TagComm = parNode.Attributes[_xmlAttributesTagcom].Value;

            if (parNode.Attributes[_xmlAttributesTagSuffix] != null)
                Content.TagSuffix = parNode.Attributes[_xmlAttributesTagSuffix].Value;

            if (parNode.Attributes[_xmlAttributesTagSuffixFormat] != null)
                Content.TagSuffixFormat = parNode.Attributes[_xmlAttributesTagSuffixFormat].Value;

            localize = parNode.Attributes[_xmlAttributesLocalizeTagSuffixTagSuffix];
            if (localize != null && bool.TryParse(localize.Value, out bLocalize))
                Content.LocalizeTagSuffix = bLocalize;

            if (parNode.Attributes[_xmlAttributesRegExp] != null)
                Content.RegExp = parNode.Attributes[_xmlAttributesRegExp].Value;

            if (parNode.Attributes[_xmlAttributesRegExpMsg] != null)
                Content.RegExpMsg = parNode.Attributes[_xmlAttributesRegExpMsg].Value;

            // A leaf attribute sets RelativeLeaf. ParseParameterNode relies on this to decide
            // whether the parameter gets a data source.
            if (parNode.Attributes["leaf"] != null)
                Content.RelativeLeaf = parNode.Attributes["leaf"].Value;

            // Default
            XmlNode defaultParams = parNode.SelectSingleNode(_xmlDynamicNodesColumnsDefaultValue);

            //Parse for default value
            if (isDynEntityCol)
            {
                // Grid columns accept the richer default syntax with modes and ranges. Static
                // parameters take the default element's InnerXml as a fixed value.
                ParseDynEntityColDefVal(Content, defaultParams);
            }
            else
            {
                ParseParameterDefVal(Content, defaultParams);
            }

            #endregion

            if (Content is ListContent)
            {
                List<ListItem> ListItems;

                switch (modelEntityType)
                {
                    case ModelEntityType.NumericList:
                        // A numeric list needs a list element with min and max. Its items are
                        // generated, not read.
                        ParseNumericList(parNode, out ListItems);
                        (Content as ListContent).List = ListItems;
                        break;
                    case ModelEntityType.TagList:
                        List<string> idImgList;
                        ParseTagList(parNode, out idImgList, out ListItems);
                        (Content as ListContent).IdImgList = idImgList;
                        (Content as ListContent).List = ListItems;
                        break;
                    case ModelEntityType.List:
                        // Only List content receives the localization type and the manager, so
                        // only lists can be filled by the manager.
                        ParseList(parNode, out idImgList, out ListItems, localizationType, manager);
                        (Content as ListContent).IdImgList = idImgList;
                        (Content as ListContent).List = ListItems;
                        break;
                }
            }
            else if (Content is PluginContent)
            {
                string pluginTypeString;
                PluginInstance pluginInstance;
                // Plugin content needs PluginsHelper to be set, so ParsePlugins must have run
                // earlier in the same process.
                ParsePlugin(parNode, out pluginTypeString, out pluginInstance);
                (Content as PluginContent).PluginTypeString = pluginTypeString;
                (Content as PluginContent).PluginInstance = pluginInstance;
            }
            else if (Content is RangeContent)
            {
                int minNum;
                int maxNum;
                // A RangeContent requires a range child with integer min and max.
                ParseNumericRange(parNode, out minNum, out maxNum);
                (Content as RangeContent).SetRange(minNum, maxNum);
            }
            else if (Content is TrackBarContent)
            {
                int min;
                int max;
                bool isPerc;
                int step;
                float textValueRatio;
                // All trackbar values, including the defaults for step and ratio, are copied onto
                // the content.
                ParseTrackbar(parNode, out min, out max, out isPerc, out step, out textValueRatio);
                (Content as TrackBarContent).TrackBarMin = min;
                (Content as TrackBarContent).TrackBarMax = max;
                (Content as TrackBarContent).TrackBarTextValueRatio = textValueRatio;
                (Content as TrackBarContent).TrackBarStep = step;
                (Content as TrackBarContent).TrackBarIsPercentage = isPerc;
            }
            else if (Content is GenericContent)
            {
                GenericContent gc = Content as GenericContent;

                // Gestione dell'attributo Encrypt .....IT SHOULD BE NEVER USED!!! HANDLE WITH CARE!!
                if (parNode.Attributes[_xmlAttributesEncrypt] != null)
                {
                    // bool.Parse makes any non-boolean encrypt text an exception.
                    gc.Encrypt = bool.Parse(parNode.Attributes[_xmlAttributesEncrypt].Value);
                }
            }

            return Content;
        }

        private static void ParseDynEntityColDefVal(Content content, XmlNode defaultValueNode)
        {
            // Defaults to Value mode. With no default element, the fixed value is the localized
            // "value not set" text.
            content.DefValMode = E_DefValModality.Value;

            if (defaultValueNode != null)
            {
                if (defaultValueNode.Attributes["mode"] != null)
                {
                    String valueMode = defaultValueNode.Attributes["mode"].Value;
                    try
                    {
                        // The mode name is matched case-insensitively against E_DefValModality. An
                        // unknown name becomes a localized BTException showing the text.
                        content.DefValMode = (E_DefValModality)Enum.Parse(typeof(E_DefValModality), valueMode, true);
                    }
                    catch (Exception ex)
                    {
                        throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.ModeDefVal"), valueMode));
                    }

                    if (content.DefValMode == E_DefValModality.Value)
                    {
                        // In Value mode, the default element's InnerXml, markup included, is the
                        // fixed default.
                        content.DefValFixed = defaultValueNode.InnerXml;
                    }
                    else
                    {
                        // Every other mode needs a range child with an in attribute that is a
                        // bool, an optional msg, and min and max children, each with a type
                        // attribute and a value attribute.
                        XmlNode range = defaultValueNode.SelectSingleNode(_xmlDynamicNodesColumnsDefvalRange);
                        if (range == null)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.NoRange"), valueMode));
                        }
                        if (range.Attributes[_xmlDynamicNodesColumnsDefvalRangeIn] == null)
                        {
                            throw new BTException(Localize.GetString("err.XmlConfFile.NoRangeInVal"));
                        }
                        String inRange = range.Attributes[_xmlDynamicNodesColumnsDefvalRangeIn].Value;
                        try
                        {
                            content.DefValRange.In = bool.Parse(inRange);
                        }
                        catch (Exception)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.BadRangeInVal"), inRange));
                        }

                        if (range.Attributes[_xmlDynamicNodesColumnsDefvalRangeMsg] != null)
                            content.DefValRange.Msg = range.Attributes[_xmlDynamicNodesColumnsDefvalRangeMsg].Value;

                        XmlNode min = range.SelectSingleNode(_xmlDynamicNodesColumnsDefvalRangeMin);
                        if (min == null)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.NoMinRange"), valueMode));
                        }
                        if (min.Attributes[_xmlDynamicNodesColumnsDefvalRangeType] == null)
                        {
                            throw new BTException(Localize.GetString("err.XmlConfFile.NoMinRangeTypeVal"));
                        }
                        String minType = min.Attributes[_xmlDynamicNodesColumnsDefvalRangeType].Value;
                        try
                        {
                            // Range bound types are matched case-insensitively against
                            // E_DefValRangeType. Bound values are stored as text.
                            content.DefValRange.MinType = (E_DefValRangeType)Enum.Parse(typeof(E_DefValRangeType), minType, true);
                        }
                        catch (Exception)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.BadMinRangeTypeVal"), minType));
                        }
                        if (min.Attributes[_xmlDynamicNodesColumnsDefvalRangeValue] == null)
                        {
                            throw new BTException(Localize.GetString("err.XmlConfFile.NoMinRangeVal"));
                        }
                        content.DefValRange.MinVal = min.Attributes[_xmlDynamicNodesColumnsDefvalRangeValue].Value;

                        XmlNode max = range.SelectSingleNode(_xmlDynamicNodesColumnsDefvalRangeMax);
                        if (max == null)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.NoMaxRange"), valueMode));
                        }
                        if (max.Attributes[_xmlDynamicNodesColumnsDefvalRangeType] == null)
                        {
                            throw new BTException(Localize.GetString("err.XmlConfFile.NoMaxRangeTypeVal"));
                        }
                        String maxType = max.Attributes[_xmlDynamicNodesColumnsDefvalRangeType].Value;
                        try
                        {
                            content.DefValRange.MaxType = (E_DefValRangeType)Enum.Parse(typeof(E_DefValRangeType), maxType, true);
                        }
                        catch (Exception)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.BadMaxRangeTypeVal"), maxType));
                        }
                        if (max.Attributes[_xmlDynamicNodesColumnsDefvalRangeValue] == null)
                        {
                            throw new BTException(Localize.GetString("err.XmlConfFile.NoMaxRangeVal"));
                        }
                        content.DefValRange.MaxVal = max.Attributes[_xmlDynamicNodesColumnsDefvalRangeValue].Value;

                        // columns/col is looked up under the default element, not under range. It
                        // is optional and may contain any number of entries.
                        XmlNodeList columns = defaultValueNode.SelectNodes(_xmlDynamicNodesColumnsDefvalRangeCol);

                        if (columns != null && columns.Count > 0)
                        {
                            foreach (XmlNode column in columns)
                            {
                                ContentDefValCol col = new ContentDefValCol();

                                if (column.Attributes[_xmlDynamicNodesColumnsDefvalColMode] == null)
                                {
                                    throw new BTException(Localize.GetString("err.XmlConfFile.NoDefValModeCol"));
                                }
                                String type2 = column.Attributes[_xmlDynamicNodesColumnsDefvalColMode].Value;
                                try
                                {
                                    col.Mode = (E_DefValColMode)Enum.Parse(typeof(E_DefValColMode), type2, true);
                                }
                                catch (Exception)
                                {
                                    throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.BadDefValModeCol"), type2));
                                }

                                // A Range-mode entry needs both high_key and low_key. A
                                // Single-mode entry needs key. Other modes store only the mode.
                                if (col.Mode == E_DefValColMode.Range)
                                {
                                    if (column.Attributes[_xmlDynamicNodesColumnsDefvalColHighKey] == null)
                                    {
                                        throw new BTException(Localize.GetString("err.XmlConfFile.NoDefValModeHighKey"));
                                    }
                                    col.High_Key = column.Attributes[_xmlDynamicNodesColumnsDefvalColHighKey].Value;
                                    if (column.Attributes[_xmlDynamicNodesColumnsDefvalColLowKey] == null)
                                    {
                                        throw new BTException(Localize.GetString("err.XmlConfFile.NoDefValModeLowKey"));
                                    }
                                    col.Low_Key = column.Attributes[_xmlDynamicNodesColumnsDefvalColLowKey].Value;
                                }
                                else if (col.Mode == E_DefValColMode.Single)
                                {
                                    if (column.Attributes[_xmlDynamicNodesColumnsDefvalColKey] == null)
                                    {
                                        throw new BTException(Localize.GetString("err.XmlConfFile.NoDefValModeKey"));
                                    }
                                    col.Key = column.Attributes[_xmlDynamicNodesColumnsDefvalColKey].Value;
                                }
                                content.DefValCols.Add(col);
                            }
                        }
                    }
                }
                else
                {
                    // A default element without a mode attribute behaves exactly like mode Value.
                    content.DefValMode = E_DefValModality.Value;
                    content.DefValFixed = defaultValueNode.InnerXml;
                }
            }
            else
            {
                content.DefValFixed = Localize.GetString("GalviVex.ValueNotSet");
            }
        }

        private static void ParseParameterDefVal(Content content, XmlNode defaultValueNode)
        {
            content.DefValMode = E_DefValModality.Value;
            // Static parameters only support a fixed default: the InnerXml of the default element,
            // or the localized "value not set" text when it is absent.
            content.DefValFixed = (defaultValueNode != null) ? defaultValueNode.InnerXml : Localize.GetString("GalviVex.ValueNotSet");
        }

        /// <summary>
        /// Parsing di una singola colonna
        /// </summary>
        /// <param name="node"></param>
        /// <param name="baseModel">Se specificato carica i dati relativi al dataSouce , nodeId ed entityModelId</param>
        /// <returns></returns>
        internal static GridCellEntityModel ParseEntityColumnModel(XmlNode node, GridCellEntityModel baseModel, GalviVexManager manager)
        {
            // Re-parses a column into an existing model, reusing its current localization flag.
            // DataSource, NodeId, EntityTypeId and Order are not set by the shared parser, so they
            // keep baseModel's values.
            GridCellEntityModel myModel = ParseEntityColumnModel(node, baseModel, baseModel.Content.LocalizeTag, manager);
            return myModel;
        }

        /// <summary>
        /// Parsing di una singola colonna
        /// </summary>
        /// <param name="node"></param>
        /// <param name="dataSource"></param>
        /// <param name="nodeId"></param>
        /// <param name="entityModelId"></param>
        /// <param name="order"></param>
        /// <param name="localize"></param>
        /// <returns></returns>
        private static GridCellEntityModel ParseEntityColumnModel(XmlNode node, string dataSource, string nodeId, string entityModelId, int order, bool localizeTag, GalviVexManager manager)
        {
            try
            {
                // Casting null selects the shared overload and makes it create a new model, which
                // then receives the grid context. Non-BT errors become a localized BTException.
                GridCellEntityModel myModel = ParseEntityColumnModel(node, (GridCellEntityModel)null, localizeTag, manager);
                myModel.DataSource = dataSource;
                myModel.NodeId = nodeId;
                myModel.EntityTypeId = entityModelId;
                myModel.Order = order;

                return myModel;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                else throw new BTException(Localize.GetString(""));
            }
        }

        /// <summary>
        /// Parsing di una singola entity colonna
        /// </summary>
        /// <param name="node"></param>
        /// <param name="baseModel"></param>
        /// <returns></returns>
        private static GridCellEntityModel ParseEntityColumnModel(XmlNode node, GridCellEntityModel baseModel, bool localizeTag, GalviVexManager manager)
        {
            // With a baseModel, that instance is modified in place and returned.
            GridCellEntityModel model = baseModel != null ? baseModel : new GridCellEntityModel();

            string attr = _xmlDynamicnodesColumnsType;
            ModelEntityType modelType = ModelEntityType.Undefined;
            // A missing type means String. Unknown type text is rejected with the raw value.
            if (node.Attributes[attr] != null)
                modelType = GalviVexUtility.ConvertType(node.Attributes[attr].Value);
            else modelType = ModelEntityType.String;
            if (modelType == ModelEntityType.Undefined)
            {
                throw new BTException(string.Format("The parameterType {0} is not managed", node.Attributes["type"].Value));
            }

            // Optional here, but CheckGridCellEntityModel rejects a column without a key.
            attr = _xmlDynamicnodesColumnsKey;
            // Ricerca dell'identificativo univoco
            if (node.Attributes[attr] != null)
                model.Key = node.Attributes[attr].Value;

            // ParseColumnWidthType throws ArgumentException for unknown text. Through the grid
            // path that becomes a BTException; through the internal overload it propagates
            // unchanged.
            attr = _xmlAttributesWidthtype;
            // Ricerca dell'attributo per definire il layout della colonna
            if (node.Attributes[attr] != null)
                model.WidthType = ParseColumnWidthType(node.Attributes[attr].Value);

            // Ricerca dell'attributo per definire la larghezza della cella
            attr = _xmlAttributesWidth;
            // width is needed unless the width type is Auto. widthType="px" without width is
            // rejected.
            if (node.Attributes[attr] != null)
                model.DefaultColumnWidth = Int32.Parse(node.Attributes[attr].Value);
            else if (model.WidthType != ColumnWidthType.Auto)
                throw new BTException(string.Format("Set the {0} attribute if {1} is not 'auto'", _xmlAttributesWidth, _xmlAttributesWidthtype));

            // The current width starts equal to the configured default.
            model.ColumnWidth = model.DefaultColumnWidth;

            attr = "enabled";
            // Ricerca dell'attributo per definire se l'editor e abilitato
            if (node.Attributes[attr] != null)
                model.Enabled = Boolean.Parse(node.Attributes[attr].Value);

            attr = _xmlAttributesVisible;
            // Ricerca dell'attributo per definire se la colonna è visibile
            if (node.Attributes[attr] != null)
                model.Visible = bool.Parse(node.Attributes[attr].Value);

            // HVACAddress sempre non visibile
            if (modelType == ModelEntityType.HVACAddress)
                model.Visible = false;

            attr = _xmlAttributesDynamicContent;
            // Ricerca dell'attributo per definire se il contenuto deve essere letto dinamicamente
            if (node.Attributes[attr] != null)
                model.IsContentDynamic = bool.Parse(node.Attributes[attr].Value);

            // Comune a tutti
            model.Content = GetContent(node, modelType, localizeTag, true, Parameter.Enum_LocalizerParType.NoLocalizerPar, manager, model.ColumnTag);

            attr = _xmlAttributesTagcom;
            if (node.Attributes[attr] != null)
                model.Content.TagComm = node.Attributes[attr].Value;

            attr = _xmlDynamicNodesColumnsColumnName;
            // colName has the last word on the content tag. It overrides both the tag attribute
            // and the initial ColumnTag.
            if (node.Attributes[attr] != null)
                model.Content.Tag = node.Attributes[attr].Value;

            // Gestione dell'attributo enum
            attr = _xmlAttributesResEnum;
            // enum uses Boolean.Parse, so any present value must be "true" or "false".
            if (node.Attributes[attr] != null)
                model.ResEnum = Boolean.Parse(node.Attributes[attr].Value);

            // Rejects models with no content, no key, an Undefined type, or no column tag unless
            // the content is HVACAddress.
            if (!CheckGridCellEntityModel(model))
                throw new BTException("Column definition not valid");

            return model;
        }

        /// <summary>
        /// Controlla la well formattness del modello. Supporta anche modelli parziali
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private static bool CheckGridCellEntityModel(GridCellEntityModel model)
        {
            // Partial models are accepted as long as these fields are present. Only HVACAddress
            // content may lack a column tag.
            if (model == null || model.Content == null || model.Key == null || (model.ColumnTag == null && model.Content.Type != ModelEntityType.HVACAddress))
                return false;

            if (model.Content.Type == ModelEntityType.Undefined)
                return false;

            return true;
        }

        /// <summary>
        /// Case-insensitive: "auto", "%" and "px". For example "PX" gives Fixed.
        /// </summary>
        private static ColumnWidthType ParseColumnWidthType(string value)
        {
            switch (value.ToLower())
            {
                case "auto":
                    return ColumnWidthType.Auto;
                case "%":
                    return ColumnWidthType.Percentuage;
                case "px":
                    return ColumnWidthType.Fixed;
                default:
                    throw new ArgumentException("The width type not valid");
            }
        }


        #endregion



        /// <summary>
        /// Reads the images element and registers each image element with its id, path and name.
        /// Missing attributes become empty strings.
        /// </summary>
        private static void ParseImages(Entities e, XmlNode rootNode, PGImagesContainer imgContainer)
        {
            XmlNode imgRoot = rootNode.SelectSingleNode("images");

            if (imgRoot == null)
                return;

            String path = "";
            if (imgRoot.Attributes["path"] != null)
                path = imgRoot.Attributes["path"].Value;

            XmlNodeList imgNodes = imgRoot.SelectNodes("image");

            foreach (XmlNode imgNode in imgNodes)
            {
                String key = "";
                String imgPath = "";
                String name = "";

                if (imgNode.Attributes[_eventAttributeId] != null)
                    key = imgNode.Attributes[_eventAttributeId].Value;

                if (imgNode.Attributes["path"] != null)
                    imgPath = imgNode.Attributes["path"].Value;

                if (imgNode.Attributes["name"] != null)
                    name = imgNode.Attributes["name"].Value;

                // A blank image path falls back to the images element's path. A root path "img"
                // with an image path of "" stores "img".
                if (imgPath.Trim().Equals(""))
                    imgPath = path;

                imgContainer.AddImage(key, imgPath, name);
            }
        }

        /// <summary>
        /// Parsing dei plugin which are available to the parameters manager.
        /// Load the assemblies take their directory from the xml configuration file specified.
        /// </summary>
        internal static void ParsePlugins(XmlNode rootNode)
        {
            // The folder passed is the directory of the executing assembly. Each call replaces the
            // static helper used by ParsePlugin.
            string configFileFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            XmlNodeList nodes = rootNode.SelectNodes("plugins/plugin");
            BELVENEXAttributes.PluginsHelper = new PluginReflectionHelper(configFileFolder, nodes);
        }

        internal static void InitRootNodeParameters(XmlDocument document, out bool isFilterable, out bool isUpdatable, out string selectedNode, out bool localizeTag, out bool linkedToBTTree, out bool canReorderTabs, out bool showHelp, out bool applyStyle, out bool managePackageLocalization)
        {
            // Every output gets a default first, so the early return below still leaves all values
            // assigned.
            isUpdatable = false;
            isFilterable = false;
            // selectedNode is always "1" here. That is the id of the implicit node
            // ParseXMLParametersFile creates when no nodes are declared.
            selectedNode = "1";
            localizeTag = true;
            linkedToBTTree = false;
            canReorderTabs = false;
            showHelp = false;
            applyStyle = false;
            managePackageLocalization = false;

            XmlElement docElement = document.DocumentElement;

            if (docElement == null)
                return;

            // Each flag is read from a root attribute through
            // XmlPropertiesFileParser.GetAttributeValueFromXMLNode, passing the same value as its
            // default above.
            applyStyle = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesApplystyle, false);
            canReorderTabs = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesCanreordertabs, false);
            showHelp = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesShowhelp, false);
            localizeTag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesLocalize, true);
            managePackageLocalization = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesManageLocalization, false);
            XmlNodeList parsNodes = docElement.SelectNodes(_nodesXPath);
            // True when any nodes/node element exists. This is the same test ParseNodes uses to
            // choose between declared nodes and the implicit node.
            linkedToBTTree = parsNodes != null && parsNodes.Count > 0;
            isFilterable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesFilterable, false);
            isUpdatable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(docElement, _xmlAttributesUpdatable, false);
        }
    }

}
