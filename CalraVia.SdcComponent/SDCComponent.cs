using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.SdcComponent.Interfaces;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// Base of every component that the SDC container creates by reflection from its XML and
    /// lays out in a step. The container calls the virtual methods; the component talks back
    /// through SdcEvent (RaiseEvent and the helpers below), which the container routes to the
    /// host or to the components that the XML subscribes.
    /// </summary>
    public abstract class SDCComponent
    {
        readonly List<string> _modifiedPaths = new List<string>();
        object _wpfControl;

        protected SDCComponent(string applicationName, SDCComponentConfiguration configuration, string language, string basePath,
            string workingFolder, bool textId, BTThemeParser themeParser, Logger logger, TxtResourceManager callerResourceManager)
        {
            ApplicationName = applicationName;
            Configuration = configuration;
            Language = language;
            BasePath = basePath;
            WorkingFolder = workingFolder;
            TextId = textId;
            ThemeParser = themeParser;
            Logger = logger;
            CallerResourceManager = callerResourceManager;
        }

        #region Properties
        public string ApplicationName { get; protected set; }
        public SDCComponentConfiguration Configuration { get; protected set; }
        public string Language { get; protected set; }
        public string BasePath { get; protected set; }
        public string WorkingFolder { get; protected set; }
        public bool TextId { get; protected set; }
        public BTThemeParser ThemeParser { get; protected set; }
        public Logger Logger { get; protected set; }
        public TxtResourceManager CallerResourceManager { get; protected set; }

        /// <summary>Id of the component's item in the SDC XML.</summary>
        public int Id { get; set; }
        /// <summary>Id of the step that shows the component.</summary>
        public int StepId { get; set; }
        /// <summary>True when the component keeps its own data instead of the project XML.</summary>
        public bool XmlIsolated { get; set; }
        /// <summary>The layout column (of the container) that holds the component.</summary>
        public object Column { get; set; }
        /// <summary>1 or 2: the splitter panel that holds the component, when its column is a splitter.</summary>
        public int PanelIndex { get; set; }

        /// <summary>The WinForms control of the component, or null.</summary>
        public virtual System.Windows.Forms.UserControl TheControl { get { return null; } }
        /// <summary>The WPF control of the component, or null: a WPF component sets it. (Neither
        /// virtual nor kept in a field of its type, so that components load where WPF is absent.)</summary>
        public System.Windows.Controls.UserControl TheWPFControl
        {
            get { return (System.Windows.Controls.UserControl)_wpfControl; }
            protected set { _wpfControl = value; }
        }
        #endregion

        #region Called by the container
        public virtual void Init() { }
        public virtual void Draw() { }
        public virtual void Redraw() { }
        public virtual void AfterAllComponentsDrawn() { }
        public virtual void StepChanging() { }
        public virtual void StepChanged() { }
        public virtual void ResetProjectData() { }
        public virtual void ProjectSaving() { }
        public virtual void ProjectSaved() { }
        public virtual void SetMHZFile(string mhzFullPath) { }
        public virtual void Dispose() { }

        public virtual void SetWorkingFolder(string workingFolder)
        {
            WorkingFolder = workingFolder;
        }

        /// <summary>Handles an event that a component of the container raised and the XML subscribes this one to.</summary>
        public virtual object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            return null;
        }

        public void CallSetProjectXml(XmlDocument projectXml, SetProjectXmlAction action)
        {
            IManageProjectXml manager = this as IManageProjectXml;
            if (manager != null)
                manager.SetProjectXml(projectXml, action);
        }

        public ProjectValidity CallGetCustomErrors()
        {
            IValidable validable = this as IValidable;
            return validable != null ? validable.GetCustomErrors() : null;
        }

        public bool CallDoesManageValidityItem(ValidityItem item, ref object nodeId)
        {
            IValidable validable = this as IValidable;
            return validable != null && validable.DoesManageValidityItem(item, out nodeId);
        }

        public Hashtable CallGetLeafDescription()
        {
            IValidable validable = this as IValidable;
            return validable != null ? validable.GetLeafDescription() : null;
        }
        #endregion

        #region Events to the container
        public event SDCEventHandler SdcEvent;

        /// <summary>Raises an event to the container and returns its answer (null without a container).</summary>
        public object RaiseEvent(string eventType, Dictionary<string, object> parameters)
        {
            SDCEventHandler handler = SdcEvent;
            return handler != null ? handler(eventType, Id, parameters) : null;
        }

        public void RaiseErrorCollectedEvent(object sender, Exception exception)
        {
            RaiseEvent("ErrorCollected", new Dictionary<string, object> { { "sender", sender }, { "exception", exception } });
        }

        /// <summary>Notes a path of the project XML that the component changed, for the next RaiseProjectModifiedEvent.</summary>
        public void AddProjectModifiedPath(XmlDocument projectXml, string path)
        {
            if (!_modifiedPaths.Contains(path))
                _modifiedPaths.Add(path);
        }

        /// <summary>Tells the container that the component changed the project XML, with the paths noted since the last call.</summary>
        public void RaiseProjectModifiedEvent(object sender, int componentId, XmlDocument projectXml)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                { "sender", sender }, { "componentId", componentId }, { "projectXml", projectXml }
            };
            if (_modifiedPaths.Count > 0)
                parameters.Add("modifiedPaths", new List<string>(_modifiedPaths));
            _modifiedPaths.Clear();
            RaiseEvent("ProjectModified", parameters);
        }

        /// <summary>Asks the container for a new unused item id (rid) of the project.</summary>
        public string RaiseRidRequiredEvent()
        {
            return (string)RaiseEvent("RidRequired", new Dictionary<string, object>());
        }

        public bool RaiseAskIsLocalizerMonoLang()
        {
            return (bool)RaiseEvent("IsLocalizerMonoLang", new Dictionary<string, object>());
        }

        public string RaiseGetCurrentDeviceLangCode()
        {
            return (string)RaiseEvent("getCurrentDeviceLangCode", new Dictionary<string, object>());
        }

        public int? RaiseGetCurrentDeviceDefaultLangPackCode(string langCode)
        {
            return (int?)RaiseEvent("getCurrentDeviceDefaultLangPackCode", new Dictionary<string, object> { { "defaultLangPackCodeLanguagePar", langCode } });
        }

        public int RaiseGetLangPackId(int packGL)
        {
            return (int)RaiseEvent("GetLangPackId", new Dictionary<string, object> { { "GetLangPackId_GLPar", packGL } });
        }

        public int RaiseGetLangPackGL(int packId)
        {
            return (int)RaiseEvent("GetLangPackGL", new Dictionary<string, object> { { "GetLangPackGL_IdPar", packId } });
        }

        public void RaiseChangeLocalization(string langCode, int langPackId)
        {
            RaiseEvent("changeLocalization", new Dictionary<string, object>
            {
                { "changeLocalizationLangCodePar", langCode }, { "changeLocalizationLangPackIdPar", langPackId }
            });
        }
        #endregion
    }
}
