/*
 * Hosts a parameter editor. The constructor loads a configuration XML file named by a
 * configuration attribute. Init parses that file into an Entities model and builds one user
 * control that holds two views: a dynamic grid for DynamicNode nodes and a property grid for all
 * other nodes. SetProjectXml binds a project XmlDocument, reads its values into the model, expands
 * templated nodes and runs init events, then writes changes back and raises a project-modified
 * event. Edits made in either grid return through handlers that write the project XML, run node
 * actions through ManageNodeEvents and report to the host as dictionary events sent through
 * RaiseEvent. Init has to run first, because nearly every other member reads the model and the two
 * managers that it creates.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Gui.DynamicGrid;
using CalraVia.GalviVex.Events;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.Utility;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.XML;
using CalraVia.Database.Manager.src.DatabaseManager;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUI.Plugins.Common;
using CalraVia.GUI.Template.v2;
using CalraVia.Localizer.Manager;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using Parameter = CalraVia.GalviVex.Model.Parameter;
using Category = CalraVia.GalviVex.Model.Category;

namespace CalraVia.GalviVex
{
    /// <summary>
    /// Most of the interface members hand their work to the Entities model or to one of the two
    /// grid managers, and the two fields _modelInstance and _selectedNode tie the members together.
    /// </summary>
    public class GalviVexManager : SDCComponent,
                                              IManageProjectXml,
                                              ILanguageChangeable,
                                              IFilterable,
                                              IManageValidationResult,
                                              ILocalizable,
                                              ILinkable,
                                              IValidable,
                                              IWaiting,
                                              IUpdatableWithStartAndStop,
                                              IUpdatable,
                                              IManageScTemplates,
                                              IExportCsv,
                                              IStartStop
    {
        #region constants
        /// <summary>
        /// Joined with a random number to build the image container prefix in the constructor.
        /// </summary>
        const string _componentName = "GalviVex";
        /// <summary>
        /// Key in Configuration.Attributes whose value is the configuration XML file name, resolved
        /// against basePath.
        /// </summary>
        const string _confFileAttributeName = "xmlfilename";
        #endregion


        #region fields
        /// <summary>
        /// Built by InitModel during Init, so it is null before Init runs; DisposeModel disposes it
        /// and sets it back to null.
        /// </summary>
        Entities _modelInstance;
        /// <summary>
        /// Created in the constructor and shared by both grid managers and the configuration
        /// parser; Dispose releases it last, after the managers and the model are gone.
        /// </summary>
        readonly PGImagesContainer _imageContainer;

        /// <summary>
        /// The container control that TheControl returns; Init adds the dynamic grid and the
        /// property grid controls to it.
        /// </summary>
        GalviVex.Gui.GalviVex _paramMgrInstance;
        DynamicNodeGridManager _dynamicGridManager;
        PropertyGridManager _propertyGridManager;
        ModelEntity _selectedEntity;
        /// <summary>
        /// Id of the node currently shown. InitRootNodeParameters fills it from the configuration,
        /// ReloadFromBuilder resets it to "1", and ChangeSelectedNode stores it even when the model
        /// has no such node.
        /// </summary>
        string _selectedNode;
        /// <summary>
        /// Loaded once in the constructor; Init parses it twice, first for root options and then
        /// for the model.
        /// </summary>
        readonly XmlDocument _configurationXml;
        /// <summary>
        /// Stays null until SetProjectXml runs, and ExistsProject tests exactly this field;
        /// handlers that write XML check it first.
        /// </summary>
        XmlDocument _projectXml;
        /// <summary>
        /// Both flags are filled from the configuration root by InitRootNodeParameters and then
        /// passed on to ParseXMLParametersFile.
        /// </summary>
        bool _linkedToBTTree;
        bool _localizeTag;
        
        /// <summary>
        /// Written by both the MhzPath setter and SetMHZFile.
        /// </summary>
        private string _mhzPath;
        private bool _showHelp;
        private bool _canReorderTabs;
        private bool _applyStyle;
        private bool _managePackageLocalization;
        private bool _filterable;
        private bool _updatable;

        Logger _myLogger;
        private string _tmpMhzPath;

        /// <summary>
        /// May be set before Init; InitModel passes it to the Entities constructor, and
        /// SetLocalizationString also pushes later changes into an existing model.
        /// </summary>
        private List<string> _localizationStrings;

        /// <summary>
        /// While true, SetProjectXml only stores the new document and skips every rebuild, check
        /// and redraw step. ManageEvent toggles it on the "DisableSetProjectXmlUpd" and
        /// "EnableSetProjectXmlUpd" events.
        /// </summary>
        private bool _disableSetProjectXmlUpd;
        #endregion
        #region IUpdatableWithStartAndStop _isRunning
        /// <summary>
        /// Set by Start and cleared by Stop; IsRunning reports it.
        /// </summary>
        private bool _isRunning;
        #endregion
        public override UserControl TheControl
        {
            get
            {
                // Returns null before Init and after Dispose, since those are the only points
                // where the control is created and released.
                return _paramMgrInstance;
            }
        }

        /// <summary>
        /// Gets or sets the brand.
        /// </summary>
        /// <value>
        /// The brand.
        /// </value>
        public string Brand { get; set; }

        /// <summary>
        /// Sets the TMP MHZ path.
        /// </summary>
        /// <value>
        /// The TMP MHZ path.
        /// </value>
        public string TmpMhzPath
        {
            set { _tmpMhzPath = value; }
        }

        private string _tmpFolder = String.Empty;

        public string TmpFolder
        {
            set
            {
                _tmpFolder = value;
                // Also copied into the static BELVENEXAttributes, where any other code that reads
                // that class sees the same folder; the field copy is what the plugin
                // initialization calls in this class receive.
                BELVENEXAttributes.TmpFolder = _tmpFolder;
            }
        }

        /// <summary>
        /// Sets the MHZ path.
        /// </summary>
        /// <value>
        /// The MHZ path.
        /// </value>
        public string MhzPath
        {
            set { _mhzPath = value; }
        }



        #region constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="GalviVexManager"/> class.
        /// </summary>
        /// <param name="applicationName">The application name.</param>
        /// <param name="configuration">The configuration.</param>
        /// <param name="language">The language.</param>
        /// <param name="basePath">The base path.</param>
        /// <param name="workingFolder">The working folder.</param>
        /// <param name="textId">if set to <c>true</c> [text id].</param>
        /// <param name="themeParser"></param>
        /// <param name="logger"></param>
        /// <param name="callerResourceManager"></param>
        public GalviVexManager(string applicationName, SDCComponentConfiguration configuration, string language, string basePath, string workingFolder, bool textId, BTThemeParser themeParser, Logger logger, TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, workingFolder, textId, themeParser,logger, callerResourceManager)
        {
            

            // Subscribes only while the static NextRidRequired event has no handler, so across
            // several managers the first one built is the one that supplies new row ids.
            if (DynamicGridUtility.GetNumHandlerNextRidEv() == 0)
            {
                DynamicGridUtility.NextRidRequired += DynamicGridUtility_NextRidRequired;
            }

            // These static BELVENEXAttributes values are process-wide, so a later manager built
            // with other settings overwrites them for all instances.
            BELVENEXAttributes.LangCode = Language;
            BELVENEXAttributes.TextId = TextId;
            BELVENEXAttributes.LogLevel = logger.GetLevel();
            BELVENEXAttributes.ApplicationName = ApplicationName;
            ThemeUtils.SetThemeParser(themeParser);
            BELVENEXAttributes.BasePath = BasePath;
            BELVENEXAttributes.WorkingFolder = WorkingFolder;


            // PluginManagerBase.ThemeParser is set only when it has no value yet; a getter that
            // throws is treated the same as an unset value.
            bool previousAssigned = true;
            try
            {
                if (PluginManagerBase.ThemeParser == null) previousAssigned = false;
            }
            catch { previousAssigned = false; }
            if (!previousAssigned) PluginManagerBase.ThemeParser = themeParser;
            _myLogger = logger;
            Localize.SetCallerResManager(CallerResourceManager);
            Localize.SetLanguageCode(Language);

            // Path.Combine joins basePath and the attribute value; if the attribute already holds
            // a rooted path, Path.Combine returns that path unchanged.
            string strFile = Configuration.Attributes[_confFileAttributeName];
            string fullPath = Path.Combine(basePath, strFile);
            // A missing file makes the constructor throw a BTException with a localized message,
            // so no instance is created.
            if (!File.Exists(fullPath))
            {
                throw new BTException(Localize.GetString("err.ConfXmlNotFound", fullPath));
            }

            // Any load failure, whether malformed XML or an IO error, is replaced by a BTException
            // that names the path; the original exception is not attached.
            try
            {
                _configurationXml = new XmlDocument();
                _configurationXml.Load(fullPath);
            }
            catch
            {
                throw new BTException(Localize.GetString("err.ConfXmlNotValid", fullPath));
            }

            // Random.Next gives a non-negative int, so the prefix looks like "GalviVex_1234567".
            // This keeps image containers of several instances apart, though two instances can
            // still draw the same number.
            string prefix = String.Format("{0}_{1}", _componentName, new Random().Next());
            _imageContainer = new PGImagesContainer(prefix, BasePath);
        }

        #endregion

        #region Filterable

        /// <summary>
        /// Determines whether this instance is filterable.
        /// </summary>
        /// <returns></returns>
        public bool IsFilterable()
        {
            return _filterable;
        }

        public void SetFilterable(bool filterable)
        {
            _filterable = filterable;
        }

        /// <summary>
        /// Filters the specified item status.
        /// </summary>
        /// <param name="itemStatus">The item status.</param>
        /// <returns></returns>
        public bool Filter(List<GUIItemStatus> itemStatus)
        {
            // Visibility is applied against the node that is currently selected, and the model's
            // result is returned to the caller.
            return SetEntityVisibility(itemStatus);
        }
        #endregion

        /// <summary>
        /// Subscribed to ExecuteModeActionsHandler in AssignEventHandlers and raised directly
        /// inside this class. Its arguments are the origin node, an optional cell or parameter and
        /// an optional row; null for the last two means every cell or parameter of the node.
        /// </summary>
        internal event ExecuteModActionsCallback ExecuteModActions;

        /// <summary>
        /// Retrieves all the editable parameters. * is NOT the valid XmlParam
        /// </summary>
        /// <returns></returns>
        public Hashtable RetrieveWritableParameters()
        {
            // Keyed by Pid. A modified parameter gets the suffix "|*", so a modified value "12" is
            // stored as "12|*" while an unmodified one stays "12". Hashtable.Add throws if two
            // parameters share a Pid.
            Hashtable hashParams = new Hashtable();
            List<Parameter> writableParameters = _modelInstance.RetrieveWritableParameters();
            foreach (Parameter wPar in writableParameters)
            {
                hashParams.Add(wPar.Pid, (wPar.Modified ? String.Format("{0}|*", wPar.Value) : wPar.Value));
            }
            return hashParams;
        }

        /// <summary>
        /// Writes the visible parameters, a line each (category;parameter;value as shown), to the CSV file that the user chooses, from the default path.
        /// </summary>
        public void ExportCSV(string defaultPath)
        {
            // Cancelling the dialog returns without writing. The StreamWriter(string) constructor
            // overwrites an existing file and writes UTF-8.
            using (SaveFileDialog dialog = new SaveFileDialog { InitialDirectory = defaultPath, Filter = "CSV (*.csv)|*.csv" })
            {
                if (dialog.ShowDialog() != DialogResult.OK)
                    return;
                // Each visible parameter gives one line: its category description, its own
                // description and its displayed text, separated by semicolons. Hidden parameters
                // are skipped.
                using (StreamWriter writer = new StreamWriter(dialog.FileName))
                    foreach (Parameter parameter in _modelInstance.GetAllParameters())
                        if (parameter.Visible)
                            writer.WriteLine("{0};{1};{2}", _modelInstance.GetCategory(parameter.Cid).GetDescription(), parameter.GetDescription(), parameter.GetContentDisplayedText());
            }
        }

        #region SDCComponent Methods

        /// <summary>
        /// Performs the initialization logic.
        /// </summary>
        public override void Init()
        {
            // Exceptions are never rethrown here. A failure is logged and reported to the host,
            // and the fields created after the failing step stay null.
            try
            {
                Log(String.Format("[GalviVexManager - {0}][Init] Start", Id));

                bool filterable;
                bool updatable;
                // One call reads every root option from the configuration. Filterable and
                // updatable go through their setters; the other options land directly in fields
                // that InitModel and the managers read next.
                XMLParametersParser.InitRootNodeParameters(_configurationXml, out filterable, out updatable, out _selectedNode, out _localizeTag, out _linkedToBTTree, out _canReorderTabs, out _showHelp, out _applyStyle, out _managePackageLocalization);
                SetFilterable(filterable);
                SetUpdatable(updatable);


                // The model has to exist before PropertyGridManager is built, because that
                // constructor receives _modelInstance.
                InitModel();
                _paramMgrInstance = new GalviVex.Gui.GalviVex();
                _dynamicGridManager = new DynamicNodeGridManager(_imageContainer, _showHelp, _canReorderTabs);
                _propertyGridManager = new PropertyGridManager(_modelInstance, _imageContainer, _showHelp, _applyStyle);


                // Both grids live inside the same container; SetControlVisibility later shows
                // exactly one of them.
                _paramMgrInstance.AddControl(_dynamicGridManager.GetControl());
                _paramMgrInstance.AddControl(_propertyGridManager.GetControl());

                // The theme is applied once both grid controls are inside the container.
                ThemeUtils.ApplyTheme(_paramMgrInstance);
                // Handlers are attached last, once both managers exist; AssignEventHandlers skips
                // any manager that is still null.
                AssignEventHandlers();
                Log(String.Format("[GalviVexManager - {0}][Init] End (No Exception Raised)", Id));
            }
            catch (Exception ex)
            {
                LogException(String.Format("[GalviVexManager - {0}][Init]", Id), ex);
                // A BTException is passed on as it is. Any other exception is replaced by a
                // generic localized BTException, so the host sees a readable message.
                if (ex is BTException)
                {
                    CollectException(ex);
                }
                else
                {
                    CollectException(new BTException(Localize.GetString("err.UnableInitParametersManager")));
                }
            }
        }

        /// <summary>
        /// Stores the folder that later InitModel and plugin initialization calls read.
        /// </summary>
        public override void SetWorkingFolder(string workingFolder)
        {
            WorkingFolder = workingFolder;
        }

        /// <summary>
        /// Sets the MHZ file.
        /// </summary>
        /// <param name="mhzFullPath">The MHZ full path.</param>

        public override void SetMHZFile(string mhzFullPath)
        {
            // Writes the same field as the MhzPath setter.
            _mhzPath = mhzFullPath;
        }

        /// <summary>
        /// Handles the drawing logic
        /// </summary>
        public override void Draw()
        {
            // Draw clears the remembered parameter so the property grid opens without a
            // preselection. Redraw keeps that parameter.
            _selectedEntity = null;
            Draw(_selectedNode, false);
        }

        public override void Redraw()
        {
            // The base redraw runs first, then the current node is drawn again without clearing
            // the dynamic grid.
            base.Redraw();
            Draw(_selectedNode, false);
        }

        /// <summary>
        /// Disposes this instance.
        /// </summary>
        public override void Dispose()
        {
            // Handlers are detached first so that no grid or static event calls back into a
            // half-disposed instance. The control is then disposed on its own thread, followed by
            // the managers, the model and the images. GC.Collect forces a full collection at the
            // end.
            UnAssignEventHandlers();
            SafeDisposeParMgrInstance();

            if (_propertyGridManager != null)
            {
                _propertyGridManager.Dispose();
                _propertyGridManager = null;
            }

            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.Dispose();
                _dynamicGridManager = null;
            }

            DisposeModel();
            _imageContainer.Dispose();
            GC.Collect();
        }

        /// <summary>
        /// Handles the eventType event
        /// </summary>
        /// <param name="eventType">Event's type</param>
        /// <param name="parameters">Event's parameters</param>
        /// <returns>An object that depends on the raised event</returns>
        public override object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            // Unknown event types are ignored, and the method returns null for every event. Each
            // case casts a value taken from the dictionary, so a missing key throws
            // KeyNotFoundException.
            switch (eventType)
            {
                case "NodeClicked":
                    // Goes through ChangeSelectedNode, which does nothing when the node is already
                    // selected.
                    string nodeId = (string) parameters["selectedNode"];
                    SetNode(nodeId);
                    break;
                case "LinkedNodeTextChanged":
                    // Renames a category in both the model and the property grid; an unknown
                    // category id is ignored.
                    string idCategory = (string) parameters["category"];
                    string value = (string) parameters["value"];
                    SetCategoryText(idCategory, value);
                    break;
                case "AckRemoveNode":
                    // Acknowledges a tree removal by dropping the node and its descendants from
                    // the model.
                    string removedNodeId = (string) parameters["nodeId"];
                    ManageAckRemoveNode(removedNodeId,parameters);
                    break;
                case "DisableSetProjectXmlUpd":
                    // While disabled, SetProjectXml keeps only the document reference until the
                    // matching enable event arrives.
                    _disableSetProjectXmlUpd = true;
                    break;
                case "EnableSetProjectXmlUpd":
                    _disableSetProjectXmlUpd = false;
                    break;

            }
            return null;
        }
        #endregion

        #region IManageProjectXml Methods
        public List<string> GetLocalizationString()
        {
            // Returns the stored list reference itself, not a copy.
            return _localizationStrings;
        }

        public void SetLocalizationString(List<string> locStrings)
        {
            _localizationStrings = locStrings;
            // Before Init there is no model yet; InitModel then reads the field when it builds the
            // model.
            if (_modelInstance != null)
            {
                _modelInstance.LocalizationStrings = locStrings;
            }

        }

        /// <summary>
        /// Determines whether a project xml document is set
        /// </summary>
        /// <returns></returns>
        public bool ExistsProject()
        {
            return _projectXml != null;
        }

        /// <summary>
        /// Sets the project XML.
        /// </summary>
        /// <param name="projectXml">The project XML.</param>
        /// <param name="action">The action.</param>
        public void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action)
        {
            // Every exception is reported through CollectException instead of being thrown, so the
            // caller cannot tell from the call whether loading succeeded.
            try
            {
                Log(String.Format("[GalviVexManager - {0}][SetProjectXml] Start", Id));

                // Short path: the document is swapped, but the model,
                // BELVENEXAttributes.ProjectXml and the screen keep their previous state.
                if (_disableSetProjectXmlUpd)
                {
                    _projectXml = projectXml;
                    return;
                }

                // Dynamic nodes from the previous project are cleared before the new document is
                // read.
                _modelInstance.ClearDynamicNodes();

                // For every action except ReloadFromBuilder, the host is told to remove each tree
                // node tied to a grid entity. This has to happen before
                // ClearEntityDynamicNodeAssociation, because the list comes from those
                // associations.
                if (action != SetProjectXmlAction.ReloadFromBuilder)
                {
                    List<string> DyNodeList = _modelInstance.GetAllEntityDynamicNodeValues();
                    foreach (string nodeId in DyNodeList)
                        RaiseRemoveNodeEvent(nodeId);
                }
                _modelInstance.ClearEntityDynamicNodeAssociation();
                _projectXml = projectXml;
                // Publishes the document through the static BELVENEXAttributes for code that reads
                // it there.
                BELVENEXAttributes.ProjectXml = _projectXml;

                // With a null document the reading steps are skipped, but plugin initialization,
                // formal checks and the redraw below still run.
                if (ExistsProject())
                {
                    bool projectModified = false;
                    bool thereAreModifications;
                    List<OnItemAddEventArg> onItemAddEventArgs;
                    // Fills the model from the project and returns the templated items still to be
                    // created; thereAreModifications reports whether reading changed the document.
                    XMLConfParser.ReadProjectXml(_modelInstance, _projectXml, out onItemAddEventArgs, this, out thereAreModifications);
                    if (thereAreModifications)
                    {
                        projectModified = true;
                    }

                    XmlNode clonedProjectRoot = _projectXml.DocumentElement.CloneNode(true);
                    // Sends the language and package read from the project to the host before
                    // templated nodes are added, and only when package localization is enabled in
                    // the configuration.
                    if (_managePackageLocalization) RaiseChangeLocalization();

                    bool fakeTmpThereAreModifications = false;
                    // Creates the nodes for each collected item, and nested items recursively; the
                    // flag returned here does not affect projectModified.
                    AddDynamicNodesRecursively(onItemAddEventArgs, out fakeTmpThereAreModifications);

                    /*
                     * guardo se ci sono dei nodi parametri relativi all'informazione di risorsa
                     * se ci sono questi vanno aggiornati perchè potrebbero contenere la stringa dell'actionid
                     * precedentemente modificata in XMLConfParser.ReadContentEntity()
                     * */
                    IEnumerable<ModelEntity> resStringParams = _modelInstance.SetResStringEntitiesValue();
                    // Every entity that SetResStringEntitiesValue returns forces a save, and each
                    // Parameter among them is written back to the project XML.
                    foreach (ModelEntity par in resStringParams)
                    {
                        projectModified = true;//devo forzare il salvataggio del progetto

                        if (par is Parameter)
                        {
                            fakeTmpThereAreModifications = false;
                            XMLConfParser.WriteParameterValueToXml(_projectXml, par as Parameter, this, out fakeTmpThereAreModifications);
                        }
                    }

                    // On FirstUpdate and ReloadFromBuilder the values already sit in the saved
                    // project, so special-template nodes are created without running modification
                    // actions.
                    bool raiseModificationsEvents = true;
                    if (action == SetProjectXmlAction.FirstUpdate ||
                        action == SetProjectXmlAction.ReloadFromBuilder)
                    {
                        raiseModificationsEvents = false;
                    }
                    // runOnlyEventsOnInit is true, so when nodes are created here, only init
                    // events run for their parameters.
                    CreateAndWriteScTplInstances(_modelInstance, _projectXml, true, raiseModificationsEvents);


                    //se loading from starter evento risulta inerte poichè tutti i valori già salvati in prj e devo solo caricarli
                    // quindi modelupdted tanto uguale


                    if (action == SetProjectXmlAction.FirstUpdate ||
                        action == SetProjectXmlAction.ReloadFromBuilder)

                    {
                        // On the two load actions, modification actions are replayed for every
                        // property-grid node and every dynamic node. The null origin arguments
                        // mean all parameters or cells of each node.
                        foreach (Node ntt in _modelInstance.GetNodes())
                        {
                            if (ntt.Mode == NodeViewMode.PropertyGrid)
                            {
                                ExecuteModActions(ntt, null, null);
                            }
                        }

                        foreach (DynamicNode dynNode in _modelInstance.GetAllDynamicNodes())
                        {
                            ExecuteModActions(dynNode, null, null);
                        }
                    }

                    if (action == SetProjectXmlAction.FirstUpdate || action == SetProjectXmlAction.ReloadFromBuilder)
                    {
                        bool thereAreModifications2;
                        // Init events run for the whole model, limited to Event.MaxCycle cycles;
                        // any change they make marks the project as modified.
                        EventsManager.ExecAllInit(
                            Event.MaxCycle, _modelInstance, _projectXml, this, out thereAreModifications2);
                        if (thereAreModifications2)
                        {
                            projectModified = true;
                        }
                    }

                    // For every action other than the two load actions, each dynamic node is
                    // rewritten into the project XML; the flag from that write is not used.
                    switch (action)
                    {
                        case SetProjectXmlAction.FirstUpdate:
                            break;
                        case SetProjectXmlAction.ReloadFromBuilder:
                            break;
                        default:
                            fakeTmpThereAreModifications = false;
                            _modelInstance.GetAllDynamicNodes().ForEach(
                                node =>
                                {
                                    XMLConfParser.WriteDynamicNodeToXml(_projectXml, node, _modelInstance, this, out fakeTmpThereAreModifications);
                                });
                            break;
                    }

                    


                    // A single project-modified event covers all the steps above.
                    if (projectModified)
                    {
                        RaiseProjectModified();
                    }
                }
                /* THis line of code is used to prepare the render of the plugin */
                PluginManager.InitPluginsUtility(_modelInstance, _projectXml, BasePath, WorkingFolder, _tmpFolder);

                //Do the formal checks (the controll of formality)
                ValidatorManager.DoFormalChecks(_modelInstance);
                // to fill the computed parameters
                ComputedParametersUtils.FillComputedParameters(_modelInstance);
                //Reset the forced counts of the dynamic nodes
                ForceDynamicNodeCount();
                //Launch the linked parameters
                UpdateLinkedValues();
                // A builder reload resets the selection to node "1" and rebuilds the package list
                // for the device language.
                if (action == SetProjectXmlAction.ReloadFromBuilder)
                {
                    _selectedNode = "1";
                    ReloadPackageList();
                }

                //handling of the main window
                if (action != SetProjectXmlAction.Reload)
                {
                    // Only the Reload action leaves the screen as it is; every other action
                    // redraws the selected node.
                    Redraw();
                }
                Log(String.Format("[GalviVexManager - {0}][SetProjectXml] End", Id));
            }
            catch (Exception ex)
            {
                CollectException(ex);
            }
        }

        /// <summary>
        /// Writes the scanner nodes.
        /// </summary>
        /// <param name="projectXml">The project XML.</param>
        public void WriteScNodes(XmlDocument projectXml)
        {
            // Throws if called before Init, since the model does not exist yet.
            if (_modelInstance == null)
            {
                throw new BTException("Internal error on WriteScNodes method - _modelInstance == null");
            }
            bool fakeTmpThereAreModifications = false;
            // Writes the template instance of every Sc node in the model.
            _modelInstance.GetAllScNodes().ForEach(
                node =>
                {
                    XMLConfParser.WritePropTplInstance(_projectXml, node, _modelInstance, this,out fakeTmpThereAreModifications);
                });
        }

        /// <summary>
        /// For each SC template, every item under "&lt;DataSource&gt;/item" in the project is
        /// checked. An item whose LeafSC child text equals ValueSC gets a one-action AddNode event
        /// for that template, run with a null father and reason CreateSelectCaseTpl. Example:
        /// LeafSC "type" and ValueSC "X" make an item with id "7" and a &lt;type&gt;X&lt;/type&gt;
        /// child create a node for entity "7".
        /// </summary>
        internal void CreateAndWriteScTplInstances(Entities modelInstance, XmlDocument projectXml, bool runOnlyEventsOnInit, bool raiseModificationEvent)
        {
            foreach (Template tpl in modelInstance.GetAllTemplates())
            {
                bool founded = false;
                if (tpl.Node.IsSCTemplate && !founded)
                {
                    //verifico se il tipo di speciale sia correttamente settato.
                    string strDynIds = tpl.Node.DataSource + "/item";
                    strDynIds = XMLParser.FormatXPath(strDynIds);
                    XmlNodeList yNodes = projectXml.SelectNodes(strDynIds);

                    for (int j = 0; j < yNodes.Count; j++)
                    {
                        XmlNode itemNode = yNodes[j];

                        // Each matched item needs an id attribute; without one, Attributes["id"]
                        // returns null and reading Value throws.
                        string itemId = itemNode.Attributes["id"].Value;

                        XmlNode leafNode = itemNode.SelectSingleNode(tpl.Node.LeafSC);
                        if (leafNode != null)
                        {
                            if (leafNode.InnerText == tpl.Node.ValueSC)
                            {
                                NodeEvent nodeEvent = new NodeEvent();
                                AddNodeAction actionEvent = new AddNodeAction();
                                actionEvent.TemplateId = tpl.Tid;
                                nodeEvent.AddAction(actionEvent);


                                object parameter = (object) itemId;
                                object parameterInfo = AddNodeReason.CreateSelectCaseTpl;

                                bool fakeTmpThereAreModifications;
                                // A null father is accepted here because ManageAddNodeEvent uses
                                // an empty data source for CreateSelectCaseTpl and never reads the
                                // father in that case.
                                ManageNodeEvents(null, nodeEvent, raiseModificationEvent, parameter, parameterInfo, runOnlyEventsOnInit, out fakeTmpThereAreModifications);
                                founded = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Recursion comes from ManageAddNodeEvent, whose ReadProjectXml branch reads the new
        /// node's content and calls back here for the items nested in it. The flags of all items
        /// are ORed.
        /// </summary>
        private void AddDynamicNodesRecursively(List<OnItemAddEventArg> onItemAddEventArgs, out bool thereAreModifications)
        {
            thereAreModifications = false;
            if (onItemAddEventArgs == null || onItemAddEventArgs.Count == 0)
            {
                return;
            }

            bool fakeTmpThereAreModifications;
            foreach (OnItemAddEventArg on in onItemAddEventArgs)
            {
                fakeTmpThereAreModifications = false;
                ManageNodeEvents(on.TheNode, on.NodeEvent, false, on.EntityId, AddNodeReason.ReadProjectXml,
                                 out fakeTmpThereAreModifications);
                thereAreModifications = thereAreModifications || fakeTmpThereAreModifications;
            }
        }

        /// <summary>
        /// Tells the validation module if this component manages this validity item
        /// </summary>
        /// <param name="vItem">a validity item</param>
        /// <param name="nodeId">If the method returns true, this parameter is the id used by
        /// bttree to search the node</param>
        /// <returns></returns>
        public bool DoesManageValidityItem(ValidityItem vItem, out object nodeId)
        {
            nodeId = null;

            // A null item, a null path or a missing model returns false, and nodeId stays null.
            if (vItem == null || vItem.AbsolutePath == null || _modelInstance == null)
            {
                return false;
            }

            //added the second search method (GetNodeByDataSource variant) because of issues with deleted fires
            Node ntt = _modelInstance.GetNodeByAbsPathModelEntity(vItem.AbsolutePath);
            // When the entity path lookup finds no node, the data source lookup is tried with the
            // same path.
            if (ntt == null)
            {
                ntt = _modelInstance.GetNodeByDataSource(vItem.AbsolutePath);
            }
            if (ntt == null)
            {
                return false;
            }
            // The node id is returned boxed as an object for the tree to search with.
            nodeId = ntt.Nid;
            return true;
        }

        /// <summary>
        /// Gets the custom errors.
        /// </summary>
        /// <returns></returns>
        public ProjectValidity GetCustomErrors()
        {
            // Formal errors are collected from the model and tagged with this component's Id.
            return _modelInstance.GetAllFormalErrors(Id);
        }
        #endregion

        #region IWaiting Methods
        public void StartWait()
        {
            // Both the container cursor and the property grid enter the wait state; StopWait
            // undoes both.
            _paramMgrInstance.UseWaitCursor = true;
            _propertyGridManager.StartWait();
        }

        public void StopWait()
        {
            _paramMgrInstance.UseWaitCursor = false;
            _propertyGridManager.EndWait();
        }
        #endregion

        #region IValidable Methods
        public object ValidityItemDoubleClicked(ValidityItem item)
        {
            // Selects the node that matches the item and returns its id, or an empty string when
            // no node matches.
            return RedrawFromValidityItem(item);
        }


        #endregion
        #region IManageValidationResult methods

        /// <summary>
        /// Callback method called when the result of a validation is arrived. The component updates the properties on the model 
        /// with the corresponding formal errors
        /// </summary>
        /// <param name="projectValidityGroup">The project validity group.</param>
        /// <param name="updateGraphic">if set to <c>true</c> [update graphic].</param>
        public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic)
        {
            Log(String.Format("[GalviVexManager - {0}][ValidationPerformed] Start", Id));

            // The model is always updated; redrawing happens only when the caller asks for it.
            UpdateModel(projectValidityGroup);
            if (updateGraphic)
                SafeDraw();

            Log(String.Format("[GalviVexManager - {0}][ValidationPerformed] End", Id));
        }

      
        #endregion
        #region ILinkable methods
        
        /// <summary>
        /// Method invoked when a node in the BTTree is selected
        /// </summary>
        /// <param name="nodeId"></param>
        /// <param name="e"></param>
        public void TreeNodeSelected(string nodeId, TreeViewEventArgs e)
        {
            // Only the node id is used.
            ChangeSelectedNode(nodeId);
        }

        public void SetNode(string nodeId)
        {
            ChangeSelectedNode(nodeId);
        }

        #endregion
        #region ILinkable Methods
        /// <summary>
        /// Refreshes the screen querying the received validity item for identifying the corrispondent node, parameter or entity
        /// </summary>
        /// <param name="item">The item.</param>
        /// <returns></returns>
        public string RedrawFromValidityItem(ValidityItem item)
        {
            // Stays -1 when the path does not point at a grid row; the overload fills in the row's
            // entity id otherwise.
            int gridEntityId = -1;
            Node node = _modelInstance.GetNodeByAbsPathModelEntity(item.AbsolutePath, out gridEntityId);
            if (node == null)
            {
                node = _modelInstance.GetNodeByDataSource(item.AbsolutePath);
            }

            if (node == null)
            {
                return String.Empty;
            }


            // For a dynamic node, the node is selected first, then the tab page holding the row
            // when one was found.
            if (node is DynamicNode)
            {
                DynamicNode dynaNode = node as DynamicNode;
                PMTabPage pmTabPage = null;
                if(gridEntityId != -1)
                    pmTabPage = dynaNode.GetTabPageFromEntityId(gridEntityId);

                ChangeSelectedNode(node.Nid);
                { 
                    if(pmTabPage != null)
                        _dynamicGridManager.SetTabPageSelected(pmTabPage);
                }

                return node.Nid;
            }
            // For any other node, the node is selected and focus moves to the matching parameter
            // when the path names one.
            Parameter par = _modelInstance.GetParByAbsPathModelEntity(item.AbsolutePath);
            ChangeSelectedNode(node.Nid);
            if (par != null)
                _propertyGridManager.SetFocusOnAPropertyOfPropertyGrid(par.Pid);

            return node.Nid;
        }

        public bool SetEntityVisibility(List<GUIItemStatus> nodes)
        {
            // Visibility changes are applied to the model relative to the current node; the
            // model's result is returned.
            return _modelInstance.UpdateEntityVisibility(nodes, _selectedNode);
        }

        /// <summary>
        /// Return the mapping between node id and external ID used by the Nodes.
        /// Ex: for the global parameters is the NodeId and the ExternalId is the same
        ///for the dynamic
        /// nodes the NodeId could be 1 and the mapping could be in the form:
        /// Entry1: Key=0_1; Value=3000
        /// Entry2: Key=0_2; Value=3001
        /// </summary>
        /// <returns></returns>
        public Hashtable GetLeafNodeIdsMapping()
        {
            // The Hashtable(IDictionary) constructor copies the entries, so callers can change the
            // result without touching the model's dictionary.
            Hashtable hash = new Hashtable(_modelInstance.DictLeafNodeIds);
            return hash;
        }
        #endregion

        #region Private Methods

        internal List<ListItem> GetLanguagesListItems()
        {
            List<ListItem> items = new List<ListItem>();
            // The host answers through an event; a null answer gives an empty list.
            List<LocalizerDatabaseManager.LanguageProperties> langProperties = RaiseGetPossibleLangsForDevice();
            if (langProperties != null)
            {
                foreach (LocalizerDatabaseManager.LanguageProperties langProp in langProperties)
                {
                    string code = langProp.Code;
                    // The title comes from the resource key "Languages." plus the lower-cased
                    // code, so code "IT" looks up "Languages.it". The title serves as both text
                    // and description, and the code as the value.
                    string title = Localize.GetString("Languages." + code.ToLower());
                    items.Add(new ListItem(title, title, code, false, String.Empty));
                }
            }
            return items;
        }

        internal List<ListItem> GetLangPacksListItems(string langCode)
        {
            List<ListItem> items = new List<ListItem>();
            List<Package> languagePacks = RaiseGetPackagesByLang(langCode);
            if (languagePacks != null)
            {
                foreach (Package pkg in languagePacks)
                {
                    // The package id in text form is the item value, and the package name is the
                    // shown text.
                    string code = pkg.Id.ToString();
                    string title = pkg.Name;
                    items.Add(new ListItem(title, title, code, false, String.Empty));
                }
            }
            return items;
        }

        internal string GetCurrentDeviceLang()
        {
            // The first parameter flagged as the language localizer supplies the language; with
            // none, the host is asked.
            foreach (Parameter par in _modelInstance.GetAllParameters())
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                    return par.Value;
            }

            return RaiseGetCurrentDeviceLangCode();
        }

        internal int GetCurrentDeviceLangPackId()
        {
            // The first package localizer parameter supplies the id: "12" gives 12, and a value
            // that does not parse gives -1. With no such parameter the result is also -1.
            foreach (Parameter par in _modelInstance.GetAllParameters())
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    int i = -1;
                    if (!int.TryParse(par.Value, out i))
                        i = -1;
                    return i;
                }
            }

            return -1;
        }

        private void ReloadPackageList()
        {
            // Only the first package localizer parameter gets a new list, and its content is
            // expected to be a ListContent.
            string langCode = GetCurrentDeviceLang();
            List<Parameter> modelparams = _modelInstance.GetAllParameters();
            foreach (Parameter par in modelparams)
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    ListContent lContent = par.Content as ListContent;
                    lContent.List = GetLangPacksListItems(langCode);
                    break;
                }
            }
        }

        private void InitModel()
        {
            Log(String.Format("[GalviVexManager - {0}][InitModel] Start", Id));

            // The model starts with the current localization strings, and unlocalizeOpenclose is
            // always false here.
            _modelInstance = new Entities(_localizationStrings);
            bool unlocalizeOpenclose = false;
            XMLParametersParser.ParseXMLParametersFile(_modelInstance, _imageContainer, _configurationXml, WorkingFolder, _linkedToBTTree, _localizeTag, unlocalizeOpenclose, this);

            Log(String.Format("[GalviVexManager - {0}][InitModel] End", Id));
        }

        private void RaiseDynamicNodeCountChangedEvent(DynamicNode node)
        {
            // Sends the node's current entity count with isModified false.
            RaiseDynamicNodeCountChangedEvent(node.Nid, node.GetNumberOfEntities(), false);
        }
        private void ForceDynamicNodeCount()
        {
            // Pushes the current entity count of every dynamic node to the host, whatever counts
            // were shown before.
            foreach (DynamicNode node in _modelInstance.GetAllDynamicNodes())
            {
                RaiseDynamicNodeCountChangedEvent(node);
            }
        }
        
        /// <summary>
        /// Updates the linked values.
        /// </summary>
        private void UpdateLinkedValues()
        {
            // Tells the host the current value of every linked parameter, addressed by its linked
            // node id.
            _modelInstance.GetAllLinkedParamters().ForEach(p => RaiseLinkedPropertyChangedEvent(p.LinkedNodeId, p.Value));
        }

        private void ChangePluginLanguage()
        {
            // Rebuilds the plugin of each plugin entity with the current project and folders, then
            // writes the plugin value back into the entity.
            _modelInstance.GetEntities(ModelEntityType.Plugin).ForEach(
                ntt =>
                {
                    if (ntt.Content is PluginContent)
                    {
                        PluginContent content = ntt.Content as PluginContent;
                        content.Plugin = PluginManager.CreatePlugin(content.PluginInstance, _projectXml, ntt.GetAbsolutePath(), BasePath, WorkingFolder, ntt.Dir, _tmpFolder);
                        PluginManager.SetPluginValue(ntt);
                    }
                });
        }

        private void LogWarning(string message)
        {
            // Goes to the same log, with the prefix "WARNING ".
            string fullMessage = String.Format("{0} {1}", "WARNING", message);
            Log(fullMessage);
        }
        private void Log(string message)
        {
            // Logging is skipped without any error when no logger was supplied.
            if (_myLogger != null)
            {
                _myLogger.Log(message);
            }
        }

       private void LogException(string sourceDescription, Exception ex)
       {

           if (_myLogger != null)
           {
               _myLogger.LogException(sourceDescription, ex);
           }
        }
        #region UIUtility
        /// <summary>
        /// Sets the control visibility.
        /// </summary>
        /// <param name="showGridNode">if set to <c>true</c> [show grid node].</param>
        private void SetControlVisibility(bool showGridNode)
        {
            // Exactly one of the two grids is visible after this call.
            _dynamicGridManager.SetVisibility(showGridNode);
            _propertyGridManager.SetVisibility(!showGridNode);
        }

        private void HideControls()
        {
            // Used when the selected node does not exist, so neither grid shows stale content.
            _dynamicGridManager.SetVisibility(false);
            _propertyGridManager.SetVisibility(false);
        }
        #endregion
        #region Event logic
        public void SetCategoryText(string idCategory, string value)
        {
            // An unknown category id is ignored. Otherwise the model keeps the new text as an
            // unlocalized tag and the property grid shows it.
            Category category = _modelInstance.GetCategory(idCategory);
            if (category != null)
            {
                _modelInstance.GetCategory(idCategory).SetUnlocalizedTag(value);
                _propertyGridManager.SetCategoryText(idCategory, value);
            }
        }

        private void ChangeSelectedNode(string nodeId)
        {
            // An unknown id logs a warning and hides both grids, yet still becomes the selected
            // node. Selecting the node that is already selected does nothing.
            if (!_modelInstance.ExistsNode(nodeId))
            {
                LogWarning(String.Format("The node with {0} id doesn't exists", nodeId));
                HideControls();
                _selectedNode = nodeId;
            }
            else if (!_selectedNode.Equals(nodeId))
            {
                // The dynamic grid is updated before the node changes, and the remembered
                // parameter is cleared for the new node.
                _dynamicGridManager.UpdateGridEx();
                _selectedEntity = null;
                _selectedNode = nodeId;
                // clearNeeded is true here, so the dynamic grid is cleared before the new node is
                // drawn.
                Draw(nodeId, true);
            }
        }

        private void CollectException(Exception ex)
        {
            // Errors reach the host as error-collected events raised with this instance as sender.
            RaiseErrorCollectedEvent(this, ex);
        }
        private void LogAndCollectException(string sourceDescription, Exception exception)
        {
            LogException(sourceDescription, exception);
            CollectException(exception);

        }
        #region RaiseEvents

        private void RaiseProjectModified()
        {
            // The event carries this component's Id and the current project document.
            RaiseProjectModifiedEvent(this, Id, _projectXml);
        }

        private void Draw(string nodeId, bool clearNeeded)
        {
            Log(String.Format("[GalviVexManager - {0}][Draw] Start", Id));
            // A node that is missing logs a warning and leaves both controls unchanged.
            Node node = _modelInstance.GetNode(nodeId);
            if (node == null)
            {
                LogWarning(String.Format("node not found: {0}", nodeId));
                return;
            }

            bool isDynamicNode = node is DynamicNode;
            if (isDynamicNode)
            {
                // clearNeeded decides whether the dynamic grid is cleared before drawing; the
                // property grid instead receives the remembered parameter so it can restore the
                // selection.
                _dynamicGridManager.Draw(node as DynamicNode, clearNeeded);
            }
            else
            {
                _propertyGridManager.SafeDraw(this, node, _selectedEntity);
            }
            // Visibility is switched after drawing so that the grid matching the node type is the
            // one shown.
            SetControlVisibility(isDynamicNode);
            Log(String.Format("[GalviVexManager - {0}][Draw] End", Id));
        }
        #endregion

        #endregion
        /// <summary>
        /// Updates the model.
        /// </summary>
        /// <param name="prjValidityGroup">The PRJ validity group.</param>
        private void UpdateModel(ProjectValidityGroup prjValidityGroup)
        {
            // Entity statuses are reset first. Only validity items of the ProjectOwnerId group are
            // then applied, each to its linked entities.
            _modelInstance.ResetEntitiesStatusCheckingCustomErrorStatus();
            int[] idsToQuery = new int[] { ProjectValidityGroup.ProjectOwnerId };
            List<ProjectValidity> prjErrors = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, idsToQuery);
            List<ValidityItem> items = ProjectValidityUtility.GetValidityItems(prjErrors);

            items.ForEach(item => _modelInstance.SetLinkedEntitiesStatus(item));
        }

        
        /// <summary>
        /// Delegate type that lets SafeDraw pass itself to Control.Invoke.
        /// </summary>
        delegate void SafeDrawCallBack();

        private void SafeDraw()
        {
            // Without a window handle there is nothing to draw, and Invoke would fail, so the call
            // returns early.
            if (!_paramMgrInstance.IsHandleCreated)
            {
                return;
            }

            // Called from another thread, the method re-invokes itself on the control's thread;
            // Control.Invoke waits until that call finishes.
            if (GetInvokeRequired())
            {
                SafeDrawCallBack d = new SafeDrawCallBack(SafeDraw);
                _paramMgrInstance.Invoke(d, new object[] { });
                return;
            }
            Draw(_selectedNode, false);
        }

        private bool GetInvokeRequired()
        {
            // Returns true when any manager or the container is null or reports that an invoke is
            // needed. Evaluation stops at the first true, so a null member is never dereferenced.
            return _dynamicGridManager == null ||
                _dynamicGridManager.GetInvokeRequired() ||
                _propertyGridManager == null ||
                _propertyGridManager.GetInvokeRequired() ||
                _paramMgrInstance == null ||
                _paramMgrInstance.InvokeRequired || _paramMgrInstance.GetInvokeRequired();
        }
        /// <summary>
        /// Delegate type that lets SafeDisposeParMgrInstance pass itself to Control.Invoke.
        /// </summary>
        delegate void SafeDisposeCallback();

        /// <summary>
        /// Does nothing when the container is already null. Otherwise it marshals to the control's
        /// thread when needed, disposes the control and clears the field.
        /// </summary>
        private void SafeDisposeParMgrInstance()
        {
            if (_paramMgrInstance == null)
            {
                return;
            }

            if (_paramMgrInstance.InvokeRequired)
            {
                SafeDisposeCallback d = new SafeDisposeCallback(SafeDisposeParMgrInstance);
                _paramMgrInstance.Invoke(d, new Object[] { });
                return;
            }

            _paramMgrInstance.Dispose();
            _paramMgrInstance = null;
        }

        /// <summary>
        /// Disposes the model and clears the field; calling it again does nothing.
        /// </summary>
        private void DisposeModel()
        {
            if (_modelInstance != null)
            {
                _modelInstance.Dispose();
                _modelInstance = null;
            }
        }
        #region RaiseEvent
        private void RaisePropertyModifiedEvent(string nodeId, string linkedToNode, string value)
        {
            // Host events are dictionaries with fixed keys; the host reads "nodeId",
            // "linkedToNode" and "nodeValue" for "PropertyModified".
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId},
                                                             {"linkedToNode", linkedToNode},
                                                             {"nodeValue", value}
                                                         };
            RaiseEvent("PropertyModified", dict);

        }
        private void RaiseLinkedPropertyChangedEvent(string nodeId, string value)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId},
                                                             {"nodeValue", value}
                                                         };
            RaiseEvent("LinkedPropertyChanged", dict);

        }
        /// <summary>
        /// The "DynamicNodeCountChanged" event carries the node id, its entity count and whether
        /// the count comes from an edit.
        /// </summary>
        private void RaiseDynamicNodeCountChangedEvent(string nodeId, int count, bool isModified)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId},
                                                             {"count", count},
                                                             {"isModified", isModified}
                                                         };
            RaiseEvent("DynamicNodeCountChanged", dict);

        }

        private void RaiseAddNodeEvent(List<string> newNodeId, List<string> fatherNodeId, List<string> newNodeTemplateId, List<string> nodeDescriptions)
        {
            // The lists run in parallel, so index i in each one describes the same new node; the
            // "nodeDescriptions" key is added only when that list exists.
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"newNodeIds", newNodeId},
                                                             {"fatherNodeIds", fatherNodeId},
                                                             {"newNodeTemplateIds", newNodeTemplateId}
                                                         };
            if (nodeDescriptions != null)
            {
                dict.Add("nodeDescriptions", nodeDescriptions);
            }
            RaiseEvent("AddNode", dict);

        }

        /// <summary>
        /// Tells the host to change the label of one tree node.
        /// </summary>
        private void RaiseLabelRefreshEvent(string newLabel, string nodeId)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"newLabel", newLabel},
                                                             {"nodeId", nodeId},
                                                         };
            RaiseEvent("LabelRefresh", dict);

        }

        /// <summary>
        /// "Show" and "Hide" each carry a single tree node id.
        /// </summary>
        private void RaiseShowNodeEvent(string nodeId)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId}
                                                         };
            RaiseEvent("Show", dict);

        }

        private void RaiseHideNodeEvent(string nodeId)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId}
                                                         };
            RaiseEvent("Hide", dict);

        }

        /// <summary>
        /// Asks the host to remove a tree node; the model removes it later, when "AckRemoveNode"
        /// comes back.
        /// </summary>
        private void RaiseRemoveNodeEvent(string nodeId)
        {
            Dictionary<string, object> dict = new Dictionary<string, object>
                                                         {
                                                             {"nodeId", nodeId}
                                                         };
            RaiseEvent("RemoveNode", dict);

        }

        public List<LocalizerDatabaseManager.LanguageProperties> RaiseGetPossibleLangsForDevice()
        {
            Dictionary<string, object> param = new Dictionary<string, object>();

            // The result is cast directly, so the host has to answer with this list type or null;
            // any other type throws InvalidCastException.
            return (List<LocalizerDatabaseManager.LanguageProperties>)RaiseEvent("getPossibleLangsForDevice", param);
        }

        public List<Package> RaiseGetPackagesByLang(string langCode)
        {
            Dictionary<string, object> param = new Dictionary<string, object>
                                                         {
                                                             { "getPackagesByLangCodePar", langCode }
                                                         };
            // Unlike the language query, a result of any other type becomes an empty list.
            object result = RaiseEvent("getPackagesByLang", param);
            if (result is List<Package>)
                return result as List<Package>;

            return new List<Package>();
        }

        private void RaiseChangeLocalization()
        {
            // Defaults to an empty language and package -1. When several parameters carry the same
            // flag, the last one in model order wins.
            string newLangCode = String.Empty;
            int newPackCode = -1;
            foreach (Parameter par in _modelInstance.GetAllParameters())
            {
                if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                    newLangCode = par.Value;
                else if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                {
                    // TryParse sets the value to 0 on failure, so it is put back to -1; a value of
                    // "abc" gives -1.
                    if (!int.TryParse(par.Value, out newPackCode))
                        newPackCode = -1;
                }
            }
            RaiseChangeLocalization(newLangCode, newPackCode);
        }

        #region Action
        private void ExecEventsForDynamicEntities(GridCellEntity col)
        {
            // Runs the events whose origin is this column, identified by entity type, column key,
            // row id and path.
            EventsManager.ExecByColOrigin(col.EntityTypeId, col.Key, col.EntityId.ToString(), col.GetAbsolutePath(), _modelInstance, _projectXml, this);
        }

        /// <summary>
        /// Content that is not a plugin returns false at once. Otherwise the plugin is shown, and
        /// only an OK response fills the value and description and returns true. A BTException
        /// passes through, and any other exception is wrapped in one.
        /// </summary>
        private static bool PluginCall(ModelEntity modelEntity, out string pluginValue, out string pluginDescription)
        {
            pluginDescription = null;
            pluginValue = null;
            try
            {
                if (!(modelEntity.Content is PluginContent))
                    return false;

                PluginContent content = modelEntity.Content as PluginContent;
                content.Plugin.Show();

                //GET RESULTS
                if (content.Plugin.GetResponse() != Response.OK)
                    return false;

                pluginValue = PluginManager.GetPluginValue(modelEntity);
                pluginDescription = content.Plugin.GetDescription();
                return true;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Error calling plugin", ex);
            }
        }
        #endregion

        #endregion

        #region EventHandlers

        /// <summary>
        /// Mirrors AssignEventHandlers, so every subscription made there is removed here, with the
        /// same null checks.
        /// </summary>
        private void UnAssignEventHandlers()
        {
            ExecuteModActions -= ExecuteModeActionsHandler;
            if (_propertyGridManager != null)
            {
                _propertyGridManager.ParameterModified -= _propertyGridManager_ParameterModifiedEvent;
                _propertyGridManager.ErrorCollected -= _propertyGridManager_ErrorCollected;
                _propertyGridManager.PluginCallRequired -= _propertyGridManager_PluginCallRequired;
            }


            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.SaveDynamicNode -= _dynamicGridManager_SaveDynamicNode;
                _dynamicGridManager.DynamicNodeCountChanged -= _dynamicGridManager_DynamicNodeCountChanged;
                _dynamicGridManager.ProjectModified -= _dynamicGridManager_ProjectModified;
                _dynamicGridManager.GridEntityAdded -= _dynamicGridManager_GridEntityAdded;
                _dynamicGridManager.PropertyModified -= DynamicGridManagerPropertyModified;
                _dynamicGridManager.FormalCheckRequired -= _dynamicGridManager_FormalCheckRequired;
                _dynamicGridManager.LogExceptionRequired -= _dynamicGridManager_LogExceptionRequired;
                _dynamicGridManager.TemplatedNodeAddRequested -= _dynamicGridManager_TemplatedNodeAddRequested;
                _dynamicGridManager.TemplatedNodeRemovedRequested -= _dynamicGridManager_TemplatedNodeRemovedRequested;
                _dynamicGridManager.PluginCallRequired -= _dynamicGridManager_PluginCallRequired;
                _dynamicGridManager.AddItemToExternalEntity -= _dynamicGridManager_AddItemToExternalEntity;
                _dynamicGridManager.LinkedNodeRemoveRequested -= _dynamicGridManager_LinkedNodeRemoveRequested;
                _dynamicGridManager.EntitiesRemoved -= _dynamicGridManager_EntitiesRemoved;
                _dynamicGridManager.GridEntityCreationRequested -= _dynamicGridManager_GridEntityCreationRequested;
                _dynamicGridManager.LogAndCollectExceptionRequired -= _dynamicGridManager_LogAndCollectExceptionRequired;

                
            }


            EventsRunner.ParameterModifiedByEvent -= EventsRunner_ParameterModifiedByEvent;
            EventsRunner.GridCellEntityModifiedByEvent -= EventsRunner_GridCellEntityModifiedByEvent;

            // Static handlers are removed only while the static events have subscribers.
            if (DynamicGridUtility.GetNumHandlerNextRidEv() > 0)
            {
                DynamicGridUtility.NextRidRequired -= DynamicGridUtility_NextRidRequired;
            }

            if (Content.GetNumHandlerGetPrjLeafEv() > 0)
            {
                Content.GetProjectLeafVal -= Content_GetProjectLeafVal;
            }
        }

        /// <summary>
        /// Grid handlers are attached only to managers that exist; the static EventsRunner events
        /// get this instance's handlers every time.
        /// </summary>
        private void AssignEventHandlers()
        {

            ExecuteModActions += ExecuteModeActionsHandler;
            if (_propertyGridManager != null)
            {
                _propertyGridManager.ErrorCollected += _propertyGridManager_ErrorCollected;
                _propertyGridManager.ParameterModified += _propertyGridManager_ParameterModifiedEvent;
                _propertyGridManager.PluginCallRequired += _propertyGridManager_PluginCallRequired;
            }

            if (_dynamicGridManager != null)
            {
                _dynamicGridManager.SaveDynamicNode += _dynamicGridManager_SaveDynamicNode;
                _dynamicGridManager.DynamicNodeCountChanged += _dynamicGridManager_DynamicNodeCountChanged;
                _dynamicGridManager.ProjectModified += _dynamicGridManager_ProjectModified;
                _dynamicGridManager.GridEntityAdded += _dynamicGridManager_GridEntityAdded;
                _dynamicGridManager.PropertyModified += DynamicGridManagerPropertyModified;
                _dynamicGridManager.FormalCheckRequired += _dynamicGridManager_FormalCheckRequired;
                _dynamicGridManager.LogExceptionRequired += _dynamicGridManager_LogExceptionRequired;
                _dynamicGridManager.TemplatedNodeAddRequested += _dynamicGridManager_TemplatedNodeAddRequested;
                _dynamicGridManager.TemplatedNodeRemovedRequested += _dynamicGridManager_TemplatedNodeRemovedRequested;
                _dynamicGridManager.PluginCallRequired += _dynamicGridManager_PluginCallRequired;
                _dynamicGridManager.AddItemToExternalEntity += _dynamicGridManager_AddItemToExternalEntity;
                _dynamicGridManager.LinkedNodeRemoveRequested += _dynamicGridManager_LinkedNodeRemoveRequested;
                _dynamicGridManager.EntitiesRemoved += _dynamicGridManager_EntitiesRemoved;
                _dynamicGridManager.GridEntityCreationRequested += _dynamicGridManager_GridEntityCreationRequested;
                _dynamicGridManager.LogAndCollectExceptionRequired += _dynamicGridManager_LogAndCollectExceptionRequired;
            }

            // Every instance subscribes to these static events, so the handlers compare
            // ComponentId with Id and ignore events from other components.
            EventsRunner.ParameterModifiedByEvent += EventsRunner_ParameterModifiedByEvent;
            EventsRunner.GridCellEntityModifiedByEvent += EventsRunner_GridCellEntityModifiedByEvent;

            // GetProjectLeafVal is static and gets a handler only when it has none, so leaf reads
            // go to the project document of the first subscribed instance.
            if (Content.GetNumHandlerGetPrjLeafEv() == 0)
            {
                Content.GetProjectLeafVal += Content_GetProjectLeafVal;
            }
        }

        void _propertyGridManager_ErrorCollected(object sender, Exception exception)
        {
            CollectException(exception);
        }

        #region Events
        private bool EventsRunner_ParameterModifiedByEvent(int ComponentId, Node prpNode, NodeEvent stringModEvent, Parameter parameter, string displayedText)
        {
            bool thereAreModifications = false;
            // Acts only when the event belongs to this component and carries a node event.
            if (Id == ComponentId && stringModEvent != null)
            {
                ManageNodeEvents(prpNode, stringModEvent, false,
                          parameter, displayedText, out thereAreModifications);
            }
            return thereAreModifications;
        }

        private bool EventsRunner_GridCellEntityModifiedByEvent(int ComponentId, DynamicNode dynamicNode, NodeEvent cellModEvent, GridCellEntity col, string displayedText)
        {
            bool thereAreModifications = false;
            if (Id == ComponentId && cellModEvent != null)
            {
                ManageNodeEvents(dynamicNode, cellModEvent, false,
                    col, displayedText, out thereAreModifications);
            }
            return thereAreModifications;
        }

        /// <summary>
        /// Runs the full pipeline for one edited parameter, in order: mark it modified, run
        /// modification actions, run the formal check, remember the selection, write the XML, apply
        /// localization changes, run parameter events, refresh linked and computed values and
        /// plugins, and raise project modified.
        /// </summary>
        void _propertyGridManager_ParameterModifiedEvent(Node prpNode, Parameter parameter, string displayedText)
        {
            parameter.Modified = true;
            /*
             * Executes the on_mod_value actions, like to change some parameter or to Select/Disable
             * another control or add a new dynamic node
             * */
            ExecuteModActions(prpNode, parameter, null);

            //Formal error check
            ValidityItem error;
            // The formal check result is stored on the parameter so that the grid can show its
            // validity.
            ValidatorManager.DoFormalCheck(parameter, parameter.Value, _localizationStrings, out error);
            parameter.FormalValidity = error;

            _selectedEntity = parameter;
            // The node id is looked up now and reused for the PropertyModified event further down.
            string nodeId = _modelInstance.GetNodeIdByParameterId(parameter.Pid);
            {
                bool fakeTmpThereAreModifications;
                // The value is written only when a project is bound.
                if (ExistsProject())
                {
                    XMLConfParser.WriteParameterValueToXml(_projectXml, parameter, true, this, out fakeTmpThereAreModifications);
                }
            }

            // se cambio il parametro di lingua o di packageid
            if (parameter.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar ||
                parameter.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
            {
                // The package parameter is searched for in the same node as the edited parameter,
                // and the language branch below relies on finding it there.
                Parameter packParam = null;
                List<Parameter> params1 = _modelInstance.GetParametersByNode(prpNode.Nid);
                foreach (Parameter par in params1)
                {
                    if (par.IsLocalizerParameter == Parameter.Enum_LocalizerParType.PackLocalizerPar)
                    {
                        packParam = par;
                        break;
                    }
                }

                string langCode = GetCurrentDeviceLang();
                if (parameter.IsLocalizerParameter == Parameter.Enum_LocalizerParType.LangLocalizerPar)
                {
                    //cambio la lista dei pacchetti in base alla nuova lingua selezionata
                    ListContent lContent = packParam.Content as ListContent;
                    // A new language replaces the package list with the packages that the host
                    // reports for that language.
                    lContent.List = GetLangPacksListItems(langCode);

                    //cambio il pacchetto selezionato in base al pacchetto di default della nuova lingua
                    int? pkgId = RaiseGetCurrentDeviceDefaultLangPackCode(langCode);
                    if (!pkgId.HasValue)
                    {
                        pkgId = -1;
                    }

                    packParam.Value = pkgId.ToString();
                    bool tmpThereAreModifications = false;
                    XMLConfParser.WriteParameterValueToXml(_projectXml, packParam, true, this, out tmpThereAreModifications);

                }
                // The host receives the device language and package id as the model holds them
                // now.
                RaiseChangeLocalization(langCode, GetCurrentDeviceLangPackId());
            }

            /*
             * Exceute the events related to the modification of the parameter
             * (like add a new node, modify other parameter value)
             * */
            bool thereAreModifications;
            // Runs events whose origin is this parameter, up to Event.MaxCycle cycles;
            // runOnlyEventsOnInit is false, so every event type runs.
            EventsManager.ExecByParameterOrigin(Id, parameter.Pid, parameter.GetAbsolutePath(), Event.MaxCycle, _modelInstance, _projectXml, this, false, out thereAreModifications);

            //Raise the event to update the linked values
            RaisePropertyModifiedEvent(nodeId, parameter.LinkedNodeId, parameter.Value);
            ComputedParametersUtils.FillComputedParameters(_modelInstance);
            PluginManager.InitPluginsUtility(_modelInstance, _projectXml, BasePath, WorkingFolder, _tmpFolder);
            RaiseProjectModified();
        }

        /// <summary>
        /// A plugin failure is reported to the host, and the call returns false with both outputs
        /// null.
        /// </summary>
        private bool _propertyGridManager_PluginCallRequired(ModelEntity modelEntity, out string pluginValue, out string pluginDescription)
        {
            try
            {
                return PluginCall(modelEntity, out pluginValue, out pluginDescription);
            }
            catch (Exception ex)
            {
                CollectException(ex);
                pluginValue = null;
                pluginDescription = null;
                return false;
            }
        }

        private void _dynamicGridManager_LogExceptionRequired(object sender, string sourceDescription, Exception ex)
        {
            LogException(sourceDescription, ex);
        }

        private void _dynamicGridManager_LogAndCollectExceptionRequired(object sender, string sourceDescription, Exception ex)
        {
            LogAndCollectException(sourceDescription, ex);
        }

        /// <summary>
        /// New rows created from defaults go through AddNode with modification events turned on.
        /// </summary>
        private void _dynamicGridManager_TemplatedNodeAddRequested(DynamicNode dynamicNode, NodeEvent nodeEvent, string newEntityId)
        {
            bool fakeTmpThereAreModifications;
            ManageNodeEvents(dynamicNode, nodeEvent, true,
                newEntityId, AddNodeReason.CreateFromDefault, out fakeTmpThereAreModifications);

        }
        /// <summary>
        /// Row removal passes the removed ids as the first extra argument.
        /// </summary>
        private void _dynamicGridManager_TemplatedNodeRemovedRequested(DynamicNode node, NodeEvent nodeEvent, List<int> ids)
        {
            bool fakeTmpThereAreModifications;
            ManageNodeEvents(node, nodeEvent, false,
                             ids, null, out fakeTmpThereAreModifications);
        }
        /// <summary>
        /// true selects the add branch of AddOrRemoveItemToExternalEntity, and the new row follows
        /// as the second argument.
        /// </summary>
        private void _dynamicGridManager_AddItemToExternalEntity(DynamicNode node, NodeEvent nodeEvent, GridEntity newEntity)
        {
            bool fakeTmpThereAreModifications;
            ManageNodeEvents(node, nodeEvent, true,
                true, newEntity, out fakeTmpThereAreModifications);
        }
        /// <summary>
        /// false selects the remove branch, and the removed ids follow.
        /// </summary>
        private void _dynamicGridManager_LinkedNodeRemoveRequested(DynamicNode node, NodeEvent nodeEvent, List<int> removedEntityIds)
        {
            bool fakeTmpThereAreModifications;
            ManageNodeEvents(node, nodeEvent, false,
                false, removedEntityIds, out fakeTmpThereAreModifications);
        }

        /// <summary>
        /// Same handling as the property grid plugin call.
        /// </summary>
        private bool _dynamicGridManager_PluginCallRequired(ModelEntity modelEntity, out string pluginValue, out string pluginDescription)
        {
            try
            {
                return PluginCall(modelEntity, out pluginValue, out pluginDescription);
            }
            catch (Exception ex)
            {
                CollectException(ex);
                pluginValue = null;
                pluginDescription = null;
                return false;
            }
        }

        private string Content_GetProjectLeafVal(string path)
        {
            // Resolves leaf paths against this instance's project document.
            return XMLConfParser.ReadLeaf(_projectXml, path);
        }

        private GridEntity _dynamicGridManager_GridEntityCreationRequested(DynamicNode dynamicNode, bool showMsg, int? tabId)
        {
            // The new row takes the next id from the host and has no external source entity.
            bool fakeTmpThereAreModifications = false;
            GridEntity newEntity = AddGridEntityToGrdNode(dynamicNode, showMsg, tabId, default(ExternalEntity), null, out fakeTmpThereAreModifications);
            return newEntity;
        }

        /// <summary>
        /// Each modification event is cloned and stripped of non-modification actions, so the
        /// node's own event keeps all of its actions. The scope follows the arguments: one cell,
        /// all cells of one row, or all cells of the node; for property-grid nodes, one parameter
        /// or every parameter of the node.
        /// </summary>
        private void ExecuteModeActionsHandler(Node originNode, ModelEntity originCellPar, GridEntity originRow)
        {
            /*GET ALL THE MODIFIED NODE EVENTS AND EXECUTE THEM*/
            List<NodeEvent> nodeEvents = originNode.GetModificationNodeEvents();
            if (nodeEvents != null && nodeEvents.Count > 0)
            {
                foreach (NodeEvent eventWithoutNotAssignedParameters in nodeEvents)
                {
                    if (eventWithoutNotAssignedParameters != null)
                    {
                        NodeEvent nodeEvent = eventWithoutNotAssignedParameters.Clone();

                        /*REMOVES THE ACTIONS THAT ARE NOT MODIFICATION ACTIONS*/
                        for (int i = nodeEvent.Actions.Count - 1; i >= 0; i--)
                        {
                            // The loop runs backwards so that RemoveAt does not shift the actions
                            // still to be visited.
                            if (!Model.Action.IsModificationActions(nodeEvent.Actions[i]))
                            {
                                nodeEvent.Actions.RemoveAt(i);
                            }
                        }

                        if (originNode is DynamicNode)
                        {
                            List<GridCellEntity> gridCellEntities = new List<GridCellEntity>();
                            if (originCellPar != null)
                            {
                                gridCellEntities.Add(originCellPar as GridCellEntity);
                            }
                            else if (originRow != null)
                            {
                                gridCellEntities = originRow.Entities;
                            }
                            else
                            {
                                gridCellEntities = (originNode as DynamicNode).GetAllGridCellEntities();
                            }

                            foreach (GridCellEntity gridCellEntity in gridCellEntities)
                            {
                                bool thereAreModifications = false;
                                // Each cell is passed with its displayed text, which LabelRefresh
                                // uses as the new label.
                                ManageNodeEvents(originNode, nodeEvent, false, gridCellEntity, gridCellEntity.GetDisplayedText(), out thereAreModifications);
                            }
                        }
                        else if (originNode.Mode == NodeViewMode.PropertyGrid)
                        {
                            List<Parameter> parameters = new List<Parameter>();
                            if (originCellPar == null)
                            {
                                parameters = _modelInstance.GetParametersByNode(originNode.Nid);
                            }
                            else
                            {
                                parameters.Add(originCellPar as Parameter);
                            }
                            foreach (Parameter parameter in parameters)
                            {
                                bool thereAreModifications = false;
                                ManageNodeEvents(originNode, nodeEvent, false, parameter, parameter.GetContentDisplayedText(), out thereAreModifications);
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region ManageNodeEvent

        internal object ManageNodeEvents(Node node, NodeEvent nodeEvent, bool raiseModificationEvents, object additionalParameter, object additionalParameter1, out bool thereAreModifications)
        {
            // Shorthand for the overload below with runOnlyEventsOnInit false.
            return ManageNodeEvents(node, nodeEvent, raiseModificationEvents, additionalParameter, additionalParameter1, false, out thereAreModifications);
        }

        /// <summary>
        /// The meaning of the two extra arguments depends on the action. For label, show and hide
        /// they are a cell or parameter plus its text; for AddNode an entity id string plus an
        /// AddNodeReason; for RemoveNode a List&lt;int&gt; of row ids; for external entities an add
        /// flag plus a row or ids; for linked columns a cell. The first AddNode returns the new
        /// node id at once, so later actions in the same event are not run.
        /// </summary>
        internal object ManageNodeEvents(Node node, NodeEvent nodeEvent, bool raiseModificationEvents, object additionalParameter, object additionalParameter1, bool runOnlyEventsOnInit, out bool thereAreModifications)
        {
            thereAreModifications = false;
            foreach (Model.Action action in nodeEvent.Actions)
            {
                bool tmpThereAreModifications = false;
                switch (action.ActionType)
                {
                    case ActionType.LabelRefresh:
                        LabelRefreshAction labelRefreshActionEvent = action as LabelRefreshAction;

                        if (labelRefreshActionEvent != null)
                        {
                            #region AdditionParameter Is GridCellEntity
                            // For a cell, the column key has to match and TestAction has to accept
                            // the cell value. The label goes to a fixed tree node, or else to
                            // every tree node linked to that row.
                            if (additionalParameter is GridCellEntity)
                            {
                                GridCellEntity gridCellEntity = additionalParameter as GridCellEntity;
                                string paramId = labelRefreshActionEvent.ColumnKey;

                                if (paramId.Equals(gridCellEntity.Key) && labelRefreshActionEvent.TestAction((additionalParameter as GridCellEntity).Value))
                                {
                                    string newLabel = gridCellEntity.GetDisplayedText();
                                    if (!String.IsNullOrEmpty(labelRefreshActionEvent.treeNodeId))
                                    {
                                        RaiseLabelRefreshEvent(newLabel, labelRefreshActionEvent.treeNodeId);
                                    }
                                    else
                                    {
                                        //Get the nodes linked to the DynamicNode
                                        List<string> linkedNodeIds =
                                            _modelInstance.GetLinkedNodeIds(gridCellEntity.EntityId.ToString(),
                                                                            node.Nid);
                                        if (linkedNodeIds != null && linkedNodeIds.Count != 0)
                                        {
                                            foreach (string linkedNodeId in linkedNodeIds)
                                            {
                                                RaiseLabelRefreshEvent(newLabel, linkedNodeId);
                                            }
                                        }
                                    }
                                }
                            }
                                #endregion
                                #region AdditionParameter Is Parameter
                            else if (additionalParameter is Parameter &&
                                     (additionalParameter as Parameter).Pid == labelRefreshActionEvent.parameterId && labelRefreshActionEvent.TestAction((additionalParameter as Parameter).Value))
                                {
                                        // For a parameter, the new label is the text passed as the
                                        // second extra argument.
                                        RaiseLabelRefreshEvent(additionalParameter1.ToString(), labelRefreshActionEvent.treeNodeId);
                                }
                                #endregion
                        }
                        break;

                    case ActionType.AddNode:
                        AddNodeAction addNodeAction = action as AddNodeAction;
                        if (addNodeAction != null)
                        {
                            #region AddNode Action
                            string templateId = addNodeAction.TemplateId;
                            // A null father gives an empty father id, which ManageAddNodeEvent
                            // uses to skip the entity association.
                            string fatherNodeId = node != null ? node.Nid : String.Empty;
                            string newEntityInfo = additionalParameter != null ? (string)additionalParameter : String.Empty;
                            // The reason comes from the second extra argument; an argument that is
                            // not an AddNodeReason makes this unboxing throw.
                            AddNodeReason addNodeReason = (AddNodeReason)additionalParameter1;
                            Dictionary<string, string> oldPidsNewPids;
                            Dictionary<string, string> oldEntityIdNewEntityId;
                            Dictionary<string, string> oldTemplateIdNewTemplateId;
                            string newNodeId = this.ManageAddNodeEvent(node, _modelInstance.GetTemplate(templateId), fatherNodeId, newEntityInfo, addNodeReason, raiseModificationEvents, out oldPidsNewPids, out oldEntityIdNewEntityId, out oldTemplateIdNewTemplateId, out thereAreModifications);
                            // Copies event definitions onto the new node, remapping parameter,
                            // entity and template ids through the three maps.
                            _modelInstance.CloneEvents(newNodeId, oldPidsNewPids, oldEntityIdNewEntityId, oldTemplateIdNewTemplateId);
                            /*
                            VERY IMPORTANT:
                            - FireEvents for the new entity: If a new parameter with a on_mod_value ecc doesn't fire 
                            (evaluate its events specified in its xml conf) but it becomes super important when there are multi-nodes since
                            this is the logic for branching an entire dynamic graph.
                            - ExecuteModActions for read parameters if it is required
                            */
                            foreach (string newPid in oldPidsNewPids.Values)
                            {
                                tmpThereAreModifications = false;
                                Parameter par = _modelInstance.GetParameter(newPid);
                                // For each new parameter, events that start from it run first,
                                // then events that target it; either one can mark the project as
                                // modified.
                                EventsManager.ExecByParameterOrigin(Id, par.Pid, par.GetAbsolutePath(), Event.MaxCycle, this._modelInstance, this._projectXml, this, runOnlyEventsOnInit, out tmpThereAreModifications);
                                thereAreModifications = thereAreModifications || tmpThereAreModifications;
                                EventsManager.ExecByParameterTarget(Id, par.Pid, Event.MaxCycle, this._modelInstance, this._projectXml, this, runOnlyEventsOnInit, out tmpThereAreModifications);
                                thereAreModifications = thereAreModifications || tmpThereAreModifications;
                            }
                            return newNodeId;
                            #endregion
                        }
                        break;

                    case ActionType.RemoveNode:
                        RemoveNodeAction removeNodeAction = action as RemoveNodeAction;
                        if (removeNodeAction != null)
                        {

                            // For each removed row, the host is asked to remove the linked tree
                            // nodes and the association is dropped. The model nodes themselves are
                            // removed when "AckRemoveNode" comes back.
                            List<int> ids = (List<int>)additionalParameter;
                            foreach (int id in ids)
                            {
                                List<string> linkedNodeIds = _modelInstance.GetLinkedNodeIds(id.ToString(), node.Nid);
                                if (linkedNodeIds != null)
                                {
                                    foreach (string linkedNodeId in linkedNodeIds)
                                    {
                                        RaiseRemoveNodeEvent(linkedNodeId);
                                    }
                                }
                                _modelInstance.RemoveEntityDynamicNodeAssociation(id.ToString(), node.Nid);
                            }

                            /*ALL THE LINKED NODES WILL BE REMOVED, THE DYNAMIC NODES OF OTHER COMPONENTS WILL BE REMOVED
                             * ASYNCRONOUS THROUGH THE REMOVE EVENT TO THE TREE, INSTEAD THE MODEL WILL BE DIRECTLY UPDATED
                             * WHEN THE REMOVENODE ACTION IS CALLED
                             * */
                            if (node is DynamicNode)
                            {
                                RaiseDynamicNodeCountChangedEvent(node as DynamicNode);
                            }
                        }
                        break;

                    case ActionType.AddOrRemoveItemToExternalEntity:
                        // The flag is unboxed before the action type is checked, so the first
                        // extra argument must be a bool for this action type.
                        bool addNode = (bool)additionalParameter;
                        if (action is AddOrRemoveItemToExternalEntityAction)
                        {
                            AddOrRemoveItemToExternalEntityAction addOrRemoveItemAction = action as AddOrRemoveItemToExternalEntityAction;
                            if (addNode)
                            {
                                GridEntity newEntity = (GridEntity)additionalParameter1;
                                // Every external entity listed by the action gets a matching new
                                // row copied from the source row.
                                addOrRemoveItemAction.ExternalEntities.ForEach(
                                    extNtt =>
                                    {
                                        this.AddExternalEntity(extNtt, newEntity, raiseModificationEvents, out tmpThereAreModifications);
                                    });
                            }
                            else
                            {
                                List<int> ids = (List<int>)additionalParameter1;
                                addOrRemoveItemAction.ExternalEntities.ForEach(
                                    extNtt =>
                                    {
                                        this.RemoveExternalEntities(extNtt, ids, out tmpThereAreModifications);
                                    });
                            }
                            thereAreModifications = thereAreModifications || tmpThereAreModifications;
                        }
                        break;

                    case ActionType.OnChangeValueLinkedColumn:
                        if (action is OnChangeValueLinkedColumnAction && node is DynamicNode)
                        {
                            OnChangeValueLinkedColumnAction onChangeValueLinkedAction = action as OnChangeValueLinkedColumnAction;
                            GridCellEntity gridCellEntity = (GridCellEntity)additionalParameter;
                            // The source row is looked up by the cell's entity id, and each
                            // external entity is then updated from it.
                            GridEntity grdNtt = (node as DynamicNode).GetEntity(gridCellEntity.EntityId);
                            onChangeValueLinkedAction.ExternalEntities.ForEach(
                                extNtt =>
                                {
                                    this.UpdateExternalEntityValue(extNtt, grdNtt, gridCellEntity,  out tmpThereAreModifications);
                                });
                        }
                        thereAreModifications = thereAreModifications || tmpThereAreModifications;
                        break;

                    case ActionType.ShowNode:
                        ShowNodeAction showNodeAction = action as ShowNodeAction;
                        if (showNodeAction != null)
                        {
                            #region AdditionParameter Is GridCellEntity
                            // Shown only when the column key matches and TestAction accepts the
                            // value, the same rule LabelRefresh uses.
                            if (additionalParameter is GridCellEntity)
                            {
                                GridCellEntity gridCellEntity = additionalParameter as GridCellEntity;
                                string paramId = showNodeAction.ColumnKey;

                                if (paramId.Equals(gridCellEntity.Key) && showNodeAction.TestAction((additionalParameter as GridCellEntity).Value))
                                {
                                    RaiseShowNodeEvent(showNodeAction.treeNodeId);
                                }
                            }
                                #endregion
                                #region AdditionParameter Is Parameter
                            else if (additionalParameter is Parameter &&
                                     (additionalParameter as Parameter).Pid == showNodeAction.parameterId && showNodeAction.TestAction((additionalParameter as Parameter).Value))
                                {
                                    RaiseShowNodeEvent(showNodeAction.treeNodeId);
                                }
                                #endregion
                        }
                        break;

                    case ActionType.HideNode:
                        HideNodeAction hideNodeAction = action as HideNodeAction;
                        if (hideNodeAction != null)
                        {
                            #region AdditionParameter Is GridCellEntity
                            // The hide rule matches the show rule but raises "Hide".
                            if (additionalParameter is GridCellEntity)
                            {
                                GridCellEntity gridCellEntity = additionalParameter as GridCellEntity;
                                string paramId = hideNodeAction.ColumnKey;

                                if (paramId.Equals(gridCellEntity.Key) && hideNodeAction.TestAction((additionalParameter as GridCellEntity).Value))
                                {
                                    RaiseHideNodeEvent(hideNodeAction.treeNodeId);
                                }
                            }
                            #endregion
                            else if (additionalParameter is Parameter && (additionalParameter as Parameter).Pid == hideNodeAction.parameterId && hideNodeAction.TestAction((additionalParameter as Parameter).Value))
                            {
                                RaiseHideNodeEvent(hideNodeAction.treeNodeId);
                            }
                        }
                        break;
                }
            }
            return null;
        }
        private void UpdateExternalEntityValue(ExternalEntity extNtt, GridEntity grdNtt, GridCellEntity gridCellEntity, out bool thereAreModifications)
        {
            thereAreModifications = false;
            // The target row has the same id as the source row. Every linked column whose internal
            // key is the edited cell's key receives the value, and then the target row is
            // rewritten with ModifyXml.
            DynamicNode targetNode = this._modelInstance.GetNodeByEntityTypeId(extNtt.EntityId);
            GridEntity targetGrdNtt = targetNode.GetEntity(grdNtt.Id);
            foreach(LinkedColumn lCol in extNtt.LinkedColumns)
            {
                if (lCol.Internal.Equals(gridCellEntity.Key))
                {
                    targetGrdNtt.UpdateCellValueByColumnKey(lCol.External, gridCellEntity.Value);
                }
            }
            XMLConfParser.WriteDynamicNodeToXml(this._projectXml, targetNode, this._modelInstance, WriteDynAction.ModifyXml, targetGrdNtt, this, out thereAreModifications);
        }
        private void AddExternalEntity(ExternalEntity extNtt, GridEntity gridEntity, bool raiseModificationEvents, out bool thereAreModifications)
        {
            thereAreModifications = false;
            // The target row reuses the source row's id, because isExternalEntity is true. The
            // host then gets the new count, and modification actions run for the new row when
            // requested.
            DynamicNode targetNode = this._modelInstance.GetNodeByEntityTypeId(extNtt.EntityId);
            GridEntity newEntity = this.AddGridEntityToGrdNode(targetNode, true, null, extNtt, gridEntity, true, out thereAreModifications);
            this.RaiseDynamicNodeCountChangedEvent(targetNode);

            if (raiseModificationEvents)
            {
                ExecuteModActions(targetNode, null, newEntity);
            }


            
            
        }
        private GridEntity AddGridEntityToGrdNode(DynamicNode targetNode, bool showMsg, int? tabId, ExternalEntity extNtt, GridEntity gridEntity, out bool thereAreModifications)
        {
            // Shorthand for a row that does not come from another entity.
            return this.AddGridEntityToGrdNode(targetNode, showMsg, tabId, extNtt, gridEntity, false, out thereAreModifications);
        }
        private GridEntity AddGridEntityToGrdNode(DynamicNode targetNode, bool showMsg, int? tabId, ExternalEntity extNtt, GridEntity gridEntity, bool isExternalEntity, out bool thereAreModifications)
        {
            thereAreModifications = false;
            // An external row keeps the source row's id. Other rows take the next id from the
            // host, and Int32.Parse throws FormatException if that id is not an integer string.
            int newId = -1;
            if (isExternalEntity)
            {
                newId = gridEntity.Id;
            }
            else
            {
                newId = Int32.Parse(DynamicGridUtility.GetNextRid());
            }
            // With a tab id the order is the next one within that tab; without one, it is the next
            // one in the node.
            int nextOrder = tabId.HasValue ? targetNode.GetNextEntityOrder(tabId.Value) : targetNode.GetNextEntityOrder();
            GridEntity newEntity = new GridEntity(targetNode.EntityModel, nextOrder, newId, targetNode.GetGridEntities(true), showMsg, targetNode.GetDataSource(), targetNode.ManageTabPages());
            if (tabId.HasValue)
            {
                newEntity.TabPageId = tabId.Value;
            }
            // Linked columns are copied only when a source row is given, in which case extNtt has
            // to be non-null. Columns the new row lacks are skipped.
            if (gridEntity != null)
            {
                foreach(LinkedColumn lCol in extNtt.LinkedColumns)
                {
                    GridCellEntity newGridCell = newEntity.GetGridCellEntityByKey(lCol.External);
                    GridCellEntity sourceGridCell = gridEntity.GetGridCellEntityByKey(lCol.Internal);
                    if (newGridCell != null)
                    {
                        newGridCell.Value = sourceGridCell.Value;
                    }
                 }
            }
            // The row joins the node before the XML write, and its plugin instance is created
            // last.
            targetNode.AddEntity(newEntity);
            XMLConfParser.WriteDynamicNodeToXml(this._projectXml, targetNode, this._modelInstance, WriteDynAction.AddXml, newEntity, this, out thereAreModifications);
            newEntity.CreatePluginInstance();

            return newEntity;
        }
        private void RemoveExternalEntities(ExternalEntity extNtt, List<int> ids, out bool thereAreModifications)
        {
            thereAreModifications = false;
            bool found = false;
            // Each row is removed from the XML before it leaves the node, because the writer
            // receives it through GetEntity(id). Any removal the writer reports marks the result.
            DynamicNode targetNode = this._modelInstance.GetNodeByEntityTypeId(extNtt.EntityId);
            foreach (int id in ids)
            {
                found = false;
                XMLConfParser.WriteDynamicNodeToXml(this._projectXml, targetNode, this._modelInstance, WriteDynAction.RemoveXml, targetNode.GetEntity(id), this, out found);
                targetNode.RemoveEntity(id);
                thereAreModifications = thereAreModifications ? true : found;
            }
            this.RaiseDynamicNodeCountChangedEvent(targetNode);
        }

        private void ManageAckRemoveNode(string removedNodeId, Dictionary<string, object> parameters)
        {
            // Removes the node and then every id that GetDescendants reports for it.
            this._modelInstance.RemoveNode(removedNodeId);
            List<string> descendants = this._modelInstance.GetDescendants(removedNodeId);
            foreach (string id in descendants)
            {
                this._modelInstance.RemoveNode(id);
            }
        }

        /// <summary>
        /// Creates the nodes of template t under the father, registers their ids with the property
        /// grid, and raises AddNode and count events. It then writes or reads project values
        /// according to the reason, and returns the id of the first created node.
        /// </summary>
        private string ManageAddNodeEvent(Node fatherNode, Template t, string fatherNodeId, string newEntityId, AddNodeReason addNodeReason, bool raiseModificationsEvents, out Dictionary<string, string> oldPidsNewPids, out Dictionary<string, string> oldEntityIdNewEntityId, out Dictionary<string, string> oldTemplateIdNewTemplateId, out bool thereAreModifications)
        {
            thereAreModifications = false;
            List<string> newCategoryIds;

            string dataSource;
            // Select-case nodes use an empty data source. A dynamic father with an entity id uses
            // that row's data source, and any other father uses its own.
            if (addNodeReason == AddNodeReason.CreateSelectCaseTpl)
            {
                dataSource = String.Empty;
            }
            else if (fatherNode is DynamicNode && !String.IsNullOrEmpty(newEntityId))
            {
                dataSource = (fatherNode as DynamicNode).GetItemDataSource(newEntityId);
            }
            else
            {
                dataSource = fatherNode.GetDataSource();
            }

            // The maps link old ids to new ids; the first returned node is the one linked to the
            // entity and the one whose id is returned.
            List<Node> ntts = _modelInstance.CreateTemplatedNodes(dataSource, newEntityId, fatherNodeId, t, out newCategoryIds, out oldPidsNewPids, out oldEntityIdNewEntityId,out oldTemplateIdNewTemplateId);
            string _firstNewNodeId = ntts[0].Nid;
            List<string> newNodeIds = new List<string>();
            // Holds the new parameter ids, which drive plugin setup and the property grid
            // mappings.
            foreach (string newPid in oldPidsNewPids.Values)
            {
                newNodeIds.Add(newPid);
            }

            //I also need to initialize the plugins so that their value can be updated after the action
            PluginManager.InitPluginsUtility(_modelInstance, newNodeIds, _projectXml, BasePath, WorkingFolder, _tmpFolder);

            // The row-to-node association is recorded only when both ids are present and the
            // reason is not CreateSelectCaseTpl.
            if (!String.IsNullOrEmpty(newEntityId) && !String.IsNullOrEmpty(fatherNodeId) && addNodeReason != AddNodeReason.CreateSelectCaseTpl)
            {
                _modelInstance.AddEntityDynamicNodeAssociation(newEntityId, fatherNodeId, _firstNewNodeId);
            }

            //Manage all the categories
            newCategoryIds.ForEach(_propertyGridManager.AddCategoryMapping);
            newNodeIds.ForEach(_propertyGridManager.AddParameterMapping);

            string labelRefresh = null;
            if (fatherNode != null)
            {
                // When the father is a dynamic node whose OnCellValueModified event has a
                // LabelRefresh action, the new tree node starts with that column's displayed text
                // from the new row. This applies only when the entity id parses as an int.
                NodeEvent nEvent = fatherNode.GetEventByType(EventType.OnCellValueModified);
                if (nEvent != null)
                {
                    Model.Action action = nEvent.GetActionByType(ActionType.LabelRefresh);
                    if (action != null && action is LabelRefreshAction && fatherNode is DynamicNode)
                    {
                        int nttId;
                        if(int.TryParse(newEntityId, out nttId))
                        {
                            LabelRefreshAction labAction = action as LabelRefreshAction;
                            DynamicNode dynNtt = fatherNode as DynamicNode;
                            GridEntity grdNtt = dynNtt.GetEntity(nttId);
                            GridCellEntity cell = grdNtt.GetGridCellEntityByKey(labAction.ColumnKey);
                            labelRefresh = cell.GetDisplayedText();
                        }
                    }
                }
            }


            List<string> newNodes = new List<string>();
            List<string> fatherNodes = new List<string>();
            List<string> newTemplateIds = new List<string>();
            List<string> labelRefreshList = new List<string>();
            // The lists run in parallel, one entry per new node; only the first node gets the
            // label.
            for (int i = 0; i < ntts.Count; i++)
            {
                Node ntt = ntts[i];
                newNodes.Add(ntt.Nid);
                fatherNodes.Add(ntt.FatherNodeId);
                newTemplateIds.Add(ntt.Tid);
                if (i == 0)
                {
                    labelRefreshList.Add(labelRefresh);
                }
                else
                {
                    labelRefreshList.Add(null);
                }
            }

            //RAISE EVENTS
            RaiseAddNodeEvent(newNodes, fatherNodes, newTemplateIds, labelRefreshList);

            if (fatherNode != null && fatherNode is DynamicNode)
            {
                RaiseDynamicNodeCountChangedEvent(fatherNode as DynamicNode);
            }

            //WRITE THE NEW VALUES IN THE PROJECT AND UPDATED EVERY PARAMETER VALUES
            bool fakeTmpThereAreModifications = false;
            List<OnItemAddEventArg> onItemAddEventArgs;

            foreach (Node node in ntts)
            {
                fakeTmpThereAreModifications = false;
                // CreateFromDefault writes every new parameter and dynamic node to the project.
                // ReadProjectXml reads the node's content and creates nested items.
                // CreateSelectCaseTpl reads the content and then writes it back.
                switch (addNodeReason)
                {
                    case AddNodeReason.CreateFromDefault:
                        foreach (string newPid in oldPidsNewPids.Values)
                        {
                            XMLConfParser.WriteParameterValueToXml(_projectXml, _modelInstance.GetParameter(newPid),true, this, out fakeTmpThereAreModifications);
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                        }

                        foreach (Node node2 in ntts)
                        {
                            if (node2 is DynamicNode)
                            {
                                XMLConfParser.WriteDynamicNodeToXml(_projectXml, (DynamicNode)node2, _modelInstance, WriteDynAction.AddXml, null, this, out fakeTmpThereAreModifications);
                            }
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                        }
                        break;
                    case AddNodeReason.ReadProjectXml:
                        XMLConfParser.ReadNodeContent(node, _projectXml, _modelInstance, out onItemAddEventArgs, this);
                        AddDynamicNodesRecursively(onItemAddEventArgs, out fakeTmpThereAreModifications);
                        thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                        break;
                    case AddNodeReason.CreateSelectCaseTpl:
                        XMLConfParser.ReadNodeContent(node, _projectXml, _modelInstance, out onItemAddEventArgs, this);

                        foreach (string newPid in oldPidsNewPids.Values)
                        {
                            XMLConfParser.WriteParameterValueToXml(_projectXml, _modelInstance.GetParameter(newPid), true, this, out fakeTmpThereAreModifications);
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                        }

                        foreach (Node node2 in ntts)
                        {
                            if (node2 is DynamicNode)
                            {
                                XMLConfParser.WriteDynamicNodeToXml(_projectXml, (DynamicNode)node2, _modelInstance, WriteDynAction.AddXml, null, this, out fakeTmpThereAreModifications);
                            }
                            thereAreModifications = thereAreModifications ? true : fakeTmpThereAreModifications;
                        }
                        break;
                        
                }
            }

            // When requested, modification actions run for each new property-grid node.
            if (raiseModificationsEvents )
            {
                foreach (Node node in ntts)
                {
                    if (node.Mode == NodeViewMode.PropertyGrid)
                    {
                        ExecuteModActions(node, null, null);
                    }
                }
            }
            return _firstNewNodeId;
        }

        #region Dyna Node Events
        void _dynamicGridManager_ProjectModified(object sender, EventArgs args)
        {
            RaiseProjectModified();
        }

        private bool _dynamicGridManager_FormalCheckRequired(ModelEntity ntt, object value, out CalraVia.Core.Validation.ProjectsValidity.ValidityItem item, bool setEntityStatus)
        {
            // Validation uses the model's localization strings, and the entity status is set only
            // when setEntityStatus is true.
            return ValidatorManager.DoFormalCheck(ntt, value, _modelInstance.LocalizationStrings, out item, setEntityStatus);
        }

        private void _dynamicGridManager_DynamicNodeCountChanged(string nodeId, int count, bool isModified)
        {
            RaiseDynamicNodeCountChangedEvent(nodeId, count, isModified);
        }

        private void _dynamicGridManager_SaveDynamicNode(DynamicNode node, WriteDynAction writeDynAction, GridEntity ntt)
        {
            // Nothing is saved while no project is bound.
            if (!ExistsProject())
            {
                return;
            }
            bool fakeTmpThereAreModifications = false;
            XMLConfParser.WriteDynamicNodeToXml(_projectXml, node, _modelInstance, writeDynAction, ntt, this, out fakeTmpThereAreModifications);
        }

        private void _dynamicGridManager_EntitiesRemoved(DynamicNode node, List<int> ids)
        {
            if (!ExistsProject())
            {
                return;
            }
            XMLConfParser.RemoveEntities(_projectXml, node, ids, this);
        }

        private void DynamicGridManagerPropertyModified(DynamicNode dynamicNode, GridCellEntity col, List<NodeEvent> nodeEvents)
        {
            // Each non-null event runs for the edited cell, and then the events whose origin is
            // that column run.
            if (nodeEvents != null && nodeEvents.Count > 0)
            {
                bool fakeTmpThereAreModifications;
                foreach (NodeEvent eventWithoutNotAssignedParameters in nodeEvents)
                {
                    if (eventWithoutNotAssignedParameters != null)
                    {
                        fakeTmpThereAreModifications = false;
                        ManageNodeEvents(dynamicNode, eventWithoutNotAssignedParameters, false, col, col.GetDisplayedText(),out fakeTmpThereAreModifications);
                    }
                }
            }
            ExecEventsForDynamicEntities(col);
        }

        private void _dynamicGridManager_GridEntityAdded(DynamicNode node, GridEntity ntt)
        {
            // Column-origin events run for each cell of the new row, then modification actions run
            // for the row.
            foreach (GridCellEntity col in ntt.Entities)
            {
                ExecEventsForDynamicEntities(col);
            }
            ExecuteModActions(node, null, ntt);
        }

        private string DynamicGridUtility_NextRidRequired()
        {
            // Row ids come from the host through the RidRequired event.
            return RaiseRidRequiredEvent();
        }
        #endregion
        #endregion
        #endregion
        #region IStartStop
        public void Start()
        {
            _isRunning = true;
            // The event name depends on whether this instance is a
            // BTWriteableParametersManagerManager.
            RaiseEvent(IsWriteableParametersManager() ? "btWpStarted" : "btRdStarted"
                , new Dictionary<string, object> { });
        }

        public void Stop()
        {
            _isRunning = false;
            RaiseEvent(IsWriteableParametersManager() ? "btWpStopped" : "btRdStopped"
                , new Dictionary<string, object> { });
        }

        public bool IsRunning()
        {
            return _isRunning;
        }

        private bool IsWriteableParametersManager()
        {
            return this is BTWriteableParametersManagerManager;
        }
        #endregion

        public bool IsUpdatable()
        {
            return _updatable;
        }

        public void SetUpdatable(bool updatable)
        {
            _updatable = updatable;
        }

        public void StartUpdates()
        {
            
        }

        public void StopUpdates()
        {
            
        }

        public void Update(Hashtable values, bool needRedraw)
        {
            // Updates default to Opened parameter types.
            Update(values, needRedraw, ConvertionParameterTypes.Opened);
        }
        public void Update(Hashtable values, bool needRedraw, ConvertionParameterTypes parameterTypes)
        {
            // Closed updates apply only to BTWriteableParametersManagerManager and Opened updates
            // only to other managers; any other combination returns without changes.
            if (parameterTypes == ConvertionParameterTypes.Closed && !(this is BTWriteableParametersManagerManager))
                return;//this case shouldn't be possibile;

            if (parameterTypes == ConvertionParameterTypes.Opened && this is BTWriteableParametersManagerManager)
                return;//this case shouldn't be possibile;

            _selectedEntity = null;
            bool thereAreNewValues;
            // New values go into the model relative to the selected node, and the selected
            // parameter is cleared first.
            _modelInstance.ParameterValuesUpdate(values, _selectedNode, parameterTypes, out thereAreNewValues);
            // An IWriteableParametersManager always saves the node state, even when no value
            // changed.
            if (thereAreNewValues || this is IWriteableParametersManager)
            {//when "this is IWriteableParameterManager" the selectedParameter value is the same of the parametervalue in the model but I have to save the value
                SaveCurrentNodeStatus();
                if (needRedraw)
                {
                    // A Closed redraw first runs init events, clears the modified flags and resets
                    // fonts, so the refreshed grid shows no edit markers.
                    if (parameterTypes == ConvertionParameterTypes.Closed)
                    {
                        bool tmpEventWasFired;
                        _propertyGridManager.ExecAllInit(_projectXml, this, out tmpEventWasFired);
                        _modelInstance.ResetModifiedValues();
                        ResetStyle();
                    }
                    SafeDraw();
                }
                else
                {
                    // Without a redraw, only the property grid is updated and refreshed.
                    UpdateAndRefreshPropertyGrid();
                }
            }
        }

        private void ResetStyle()
        {
            if (_propertyGridManager != null)
            {
                _propertyGridManager.ResetAllPropertyFont();
            }
        }

        private void SaveCurrentNodeStatus()
        {
            if (_propertyGridManager != null)
            {
                _propertyGridManager.SaveNodeStatus(_selectedNode);
            }
        }

        private void UpdateAndRefreshPropertyGrid()
        {
            if (_propertyGridManager != null)
            {
                _propertyGridManager.SafeUpdateAndRefresh();
            }
        }

        #region ILanguageChangeable
        public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
        {
            bool changeTemplate = false;
            // The theme is reapplied when the language changes to or from "ar": "en" to "ar"
            // qualifies, "en" to "it" does not, and "ar" to "ar" does not because the codes are
            // equal.
            if (!String.IsNullOrEmpty(langCode) && !langCode.Equals(BELVENEXAttributes.LangCode) && ((langCode.ToLower().Equals("ar")) || (BELVENEXAttributes.LangCode.ToLower().Equals("ar"))))
            {
                changeTemplate = true;
            }

            // Order matters: the static language and resources change first, so that the model,
            // the grid, the descriptions and the plugins all read the new language before Draw.
            BELVENEXAttributes.LangCode = langCode;
            Localize.SetLanguageCode(langCode);
            Localize.SetCallerResManager(newMasterRes);
            _modelInstance.ChangeLanguage();
            _modelInstance.ChangeLocParLanguage(this);
            _dynamicGridManager.ChangeLanguage();
            _modelInstance.FillLeafParametersDescriptionDict();

            ChangePluginLanguage();
            if (changeTemplate)
            {
                ThemeUtils.ApplyTheme(_paramMgrInstance);
            }

            Draw();
        }
        #endregion
        #region ILinkable Methods

        public int? GetLinkedComponentId()
        {
            int? id = null;
            int CandidateIdFromConfXml;
            // The "linkedTo" attribute gives the linked component id; a missing attribute or a
            // value that is not an integer returns null.
            if (Configuration.Attributes.ContainsKey("linkedTo") &&
                Int32.TryParse(Configuration.Attributes["linkedTo"], out CandidateIdFromConfXml))
            {
                id = CandidateIdFromConfXml;
            }
            return id;
        }

        /// <summary>
        /// Retrives data from the component
        /// </summary>
        /// <returns>A non null object if the retrieve process was performed without errors,
        /// null otherwise</returns>
        public object GetData()
        {
            // Hands out the same copied node id mapping as GetLeafNodeIdsMapping.
            return GetLeafNodeIdsMapping();
        }

        /// <summary>
        /// Sets the data in the component
        /// </summary>
        /// <param name="data">the data to set</param>
        public void SetData(object data)
        {
        }
        #endregion

        #region ILocalizable Methods
        /// <summary>
        /// Gets  the description of leaf parameter/entity by the id of node/parameter
        /// </summary>
        /// <returns></returns>
        public Hashtable GetLeafDescription()
        {
            // A copy of the model's description dictionary, so callers can change it freely.
            Hashtable hash = new Hashtable(_modelInstance.DictLeafParametersDescription);
            return hash;
        }

        /// <summary>
        /// Sets the selected object.
        /// </summary>
        /// <param name="obj">The obj.</param>
        public void SetSelectedObject(object obj)
        {
            // Anything that is not a string is ignored, and storing the id does not trigger a
            // redraw.
            string selectedNodeId = obj as string;
            if (selectedNodeId == null)
            {
                return;
            }

            _selectedNode = selectedNodeId;
        }
        #endregion


        #endregion
    }
}
