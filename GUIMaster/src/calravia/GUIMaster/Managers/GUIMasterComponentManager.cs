/*
 * Keeps the live GUIMaster components, each found by its GMCKey, together with their control
 * models, which are found by Name. Callers from the host go through key-based methods that look
 * the component up and return GMCNotInTheList when no component matches. Add subscribes the
 * manager to five events on each component, and Remove unsubscribes them. Each handler passes the
 * event on to the manager's own matching event, so one host subscription covers every registered
 * component. Graphics settings come from the control models rather than from the components.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.GUIMasterCommon.Reflection;
using CalraVia.GUIMasterComponent;
using System.Xml;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterComponent.Interfaces;
using System.Windows.Controls;
using CalraVia.GUIMaster.Model;
using Telerik.Windows.Controls;
using CalraVia.Core;
using CalraVia.Core.Reflection;
using System.Windows.Forms;

namespace calravia.GUIMaster.Managers
{
    internal class GUIMasterComponentManager : ComponentManager
    {
        #region Private Variables

        /// <summary>
        /// Both XPaths are relative to the document node, so they select nodes under a root element
        /// named guiMaster.
        /// </summary>
        private const string _componentNodesXPath = "guiMaster/components/component";
        private const string _groupNodesXPath      = "guiMaster/groups/group";

        #endregion Private Variables

        // questa lista contiene la lista dei componenti attivi al momento

        private readonly List<GUIMasterComponent> _componentList = new List<GUIMasterComponent>();

        /// <summary>
        /// Holds at most one model per Name. Remove does not touch this list, so a model stays here
        /// after its component is removed.
        /// </summary>
        private readonly List<GUIMasterControlModel> _controlModelList = new List<GUIMasterControlModel>();

        /// <summary>
        /// Hands the document and both XPath expressions to the base ComponentManager.
        /// </summary>
        internal GUIMasterComponentManager(XmlDocument doc)
            : base(doc, _componentNodesXPath, _groupNodesXPath)
        { }

        internal List<GUIMasterComponent> ComponentList
        {
            get
            {
                return _componentList;
            }
        }

        #region [Events]

        /// <summary>
        /// The handlers below forward to these events. While an event has no subscriber, the
        /// handler reports EventNotAssignedError back to the component.
        /// </summary>
        internal event GMCEventHandler                           GMCEventRaised;
        internal event GMCErrorEventHandler                      GMCErrorEventRaised;
        internal event GMCTimeConsumingTaskEndedEventHandler     GMCTimeConsumingTaskEndedEventRaised;
        internal event GMCTimeConsumingTaskProgressReportedEventHandler GMCTimeConsumingTaskProgressReportedEventRaised;
        internal event GMCTimeConsumingTaskStartedEventHandler   GMCTimeConsumingTaskStartedEventStarted;

        #endregion [Events]


        /// <summary>
        /// Does not check for a component with the same key. Lookups use List.Find, which returns
        /// the earliest match, so a later duplicate is never reached by key.
        /// </summary>
        internal void Add(GUIMasterComponent guiMasterComponent, GUIMasterControlModel controlModel)
        {
            _componentList.Add(guiMasterComponent);

            // If a model with the same Name already exists, this model is dropped and the earlier
            // one is kept.
            AddControlModel(controlModel);

            // These subscriptions must match the five removals in Remove, or the manager keeps
            // receiving a removed component's events.
            guiMasterComponent.GMCEvent                               += GUIMasterComponentGMCEvent;
            guiMasterComponent.GMCErrorEvent                          += GUIMasterComponentGMCErrorEvent;

            guiMasterComponent.GMCTimeConsumingTaskEnded              += guiMasterComponent_GMCTimeConsumingTaskEnded;
            guiMasterComponent.GMCTimeConsumingTaskProgressReported   += guiMasterComponent_GMCTimeConsumingTaskProgressReported;
            guiMasterComponent.GMCTimeConsumingTaskStarted            += guiMasterComponent_GMCTimeConsumingTaskStarted;
        }

        /// <summary>
        /// Looks the component up by key. If none is found, nothing happens and nothing is
        /// reported.
        /// </summary>
        internal void Remove(string key)
        {
            var gmc = GetGMCByKey(key);

            if (gmc == null) return;

            gmc.GMCEvent                              -= GUIMasterComponentGMCEvent;
            gmc.GMCErrorEvent                         -= GUIMasterComponentGMCErrorEvent;
            gmc.GMCTimeConsumingTaskEnded             -= guiMasterComponent_GMCTimeConsumingTaskEnded;
            gmc.GMCTimeConsumingTaskProgressReported  -= guiMasterComponent_GMCTimeConsumingTaskProgressReported;
            gmc.GMCTimeConsumingTaskStarted           -= guiMasterComponent_GMCTimeConsumingTaskStarted;

            // Removes the exact instance that was found, so any duplicate with the same key stays
            // in the list.
            _componentList.Remove(gmc);
        }

        internal IList<IManageProjectXml> GetGuiMasterComponentsThatManageProjectXml()
        {
            // Filters on the interface type, so the cast in Select never yields null. The result
            // is a new list that the caller may change.
            var q = _componentList.Where(gmc => gmc is IManageProjectXml).Select(gmc => gmc as IManageProjectXml);

            return q.ToList();
        }

        /// <summary>
        /// Convenience overload that discards the component's return value.
        /// </summary>
        internal IncomingCallResult CallGMCMethod(string gmcKey, string methodKey, Dictionary<string, object> parameters)
        {
            object res;
            return CallGMCMethod(gmcKey, methodKey, parameters, out res);
        }

        internal IncomingCallResult CallGMCMethod(string gmcKey, string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            LogManager.Log(string.Format("\n>>> GMC METHOD CALLED gmckey: {0} | methodKey: {1}", gmcKey, methodKey));

            var gmc = GetGMCByKey(gmcKey);

            if (gmc == null)
            {
                returnValue = null;
                return IncomingCallResult.GMCNotInTheList;
            }

            // The result code comes from the component itself, and the manager does not check it
            // further.
            return gmc.IncomingCallHandler(methodKey, parameters, out returnValue);
        }

        internal IncomingCallResult SetGMCProperty(string gmcKey, string propertyKey, object value)
        {
            var gmc = GetGMCByKey(gmcKey);

            if (gmc == null)
                return IncomingCallResult.GMCNotInTheList;

            // The property is set by name through reflection. OK is returned whenever the
            // component exists.
            ReflectionHelper.SetProperty(gmc, propertyKey, value);

            return IncomingCallResult.OK;
        }

        internal IncomingCallResult GetWpfControlGUI(string gmcKey, out System.Windows.Controls.UserControl returnValue)
        {
            var gmc = GetGMCByKey(gmcKey);

            if (gmc == null)
            {
                returnValue = null;
                return IncomingCallResult.GMCNotInTheList;
            }

            returnValue = gmc.GetWpfControlGUI();

            return IncomingCallResult.OK;
        }

        /// <summary>
        /// Always returns OK. If every model is docked, or none exist, the list is empty.
        /// </summary>
        internal IncomingCallResult GetFloatingGraficsConfigurations(out List<Grafics> grafics)
        {
            var graficsList = new List<Grafics>();

            // Any anchorage other than DOCKED counts as floating.
            var floatingControlModels = _controlModelList.FindAll(c => c.GraficsConfiguration.Anchorage != Anchorages.DOCKED);

            foreach (var controlModel in floatingControlModels)
            {
                graficsList.Add(controlModel.GraficsConfiguration);
            }

            // The list is new, but its elements are the Grafics objects held by the models, so
            // changes to them reach the models.
            grafics = graficsList;

            return IncomingCallResult.OK;
        }

        internal IncomingCallResult GetGraficsConfiguration(string gmcKey, out Grafics grafics)
        {
            // Matches the control model's Name against the component key, so it can still succeed
            // after the component was removed.
            var controlModel = _controlModelList.Find(c => c.Name == gmcKey);

            if (controlModel == null)
            {
                grafics = null;
                return IncomingCallResult.GMCNotInTheList;
            }

            grafics = controlModel.GraficsConfiguration;

            return IncomingCallResult.OK;
        }

        internal IncomingCallResult GetWFormsControlGUI(string gmcKey, out System.Windows.Forms.UserControl returnValue)
        {
            var gmc = GetGMCByKey(gmcKey);

            if (gmc == null)
            {
                returnValue = null;
                return IncomingCallResult.GMCNotInTheList;
            }

            // An explicit cast. It throws if the component returns an object that is not a Windows
            // Forms UserControl, and null passes through as null.
            returnValue = (System.Windows.Forms.UserControl)gmc.GetWFormsControlGUI();

            return IncomingCallResult.OK;
        }

        internal bool IsComponentInList(string key)
        {
            return _componentList.Exists(c => c.GMCKey == key);
        }

        #region [Utility Methods]

        /// <summary>
        /// Returns null when no component has the key, and every public lookup turns that null into
        /// GMCNotInTheList.
        /// </summary>
        private GUIMasterComponent GetGMCByKey(string key)
        {
            return _componentList.Find(c => c.GMCKey == key);            
        }

        private void AddControlModel(GUIMasterControlModel controlModel)
        {
            if (!ExistsControlModel(controlModel))
                _controlModelList.Add(controlModel);
        }

        /// <summary>
        /// Existence is decided by Name only.
        /// </summary>
        private bool ExistsControlModel(GUIMasterControlModel controlModel)
        {
            return _controlModelList.Find(c => c.Name == controlModel.Name) != null;
        }

        #endregion [Utility Methods]

        #region [Component Events Handling]

        /// <summary>
        /// The host's returned status goes straight back to the component that raised the error.
        /// </summary>
        private EventAssignmentStatus GUIMasterComponentGMCErrorEvent(string gmcKey, object sender, Exception exception)
        {
            if (GMCErrorEventRaised != null)
                return GMCErrorEventRaised(gmcKey, sender, exception);
            return EventAssignmentStatus.EventNotAssignedError;
        }

        private EventAssignmentStatus GUIMasterComponentGMCEvent(string gmcKey, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            // The out parameter has to be assigned before the early return below.
            returnValue = null;

            if (GMCEventRaised == null)
                return EventAssignmentStatus.EventNotAssignedError;

            // Whatever status the host handler returns is ignored, so the component receives OK
            // whenever a subscriber exists.
            GMCEventRaised(gmcKey, eventKey, parameters, out returnValue);

            return EventAssignmentStatus.OK;
        }

        #endregion [Component Events Handling]

        #region [TimeConsumingTask Support]

        /// <summary>
        /// The maximum progress value is passed through unchanged, for example 100 for a task
        /// reported in percent.
        /// </summary>
        EventAssignmentStatus guiMasterComponent_GMCTimeConsumingTaskStarted(string gmcKey, string taskId, TimeConsumingTaskMode timeConsumingTaskMode, int maxProgressValue)
        {
            if (GMCTimeConsumingTaskStartedEventStarted != null)
                return GMCTimeConsumingTaskStartedEventStarted(gmcKey, taskId, timeConsumingTaskMode, maxProgressValue);
            return EventAssignmentStatus.EventNotAssignedError;
        }

        EventAssignmentStatus guiMasterComponent_GMCTimeConsumingTaskProgressReported(string gmcKey, string taskId, int progressValue)
        {
            if (GMCTimeConsumingTaskProgressReportedEventRaised != null)
                return GMCTimeConsumingTaskProgressReportedEventRaised(gmcKey, taskId, progressValue);
            return EventAssignmentStatus.EventNotAssignedError;
        }

        EventAssignmentStatus guiMasterComponent_GMCTimeConsumingTaskEnded(string gmcKey, string taskId, object returnedObject)
        {
            if (GMCTimeConsumingTaskEndedEventRaised != null)
                return GMCTimeConsumingTaskEndedEventRaised(gmcKey, taskId, returnedObject);
            return EventAssignmentStatus.EventNotAssignedError;
        }

        #endregion [TimeConsumingTask Support]

        /// <summary>
        /// Releases nothing, and any component still in the list stays subscribed to this manager.
        /// </summary>
        public override void Dispose()
        {
            
        }
    }
}
