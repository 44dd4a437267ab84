/*
 * Loads a step-and-column configuration from an XML file and uses it to host pluggable SDC
 * components inside one control, laid out as a single step, tabs or a wizard. The host talks to it
 * through string keys passed to IncomingCallHandler. Components talk back through SDCEventRaised,
 * where a fixed set of "static" events is forwarded to the host with RaiseGMCEvent. Every other
 * event is routed to the subscribers that the step manager lists for the publisher. The
 * constructor only builds the step, component and control managers. InitComponents must run before
 * any step navigation, because it creates the components, picks the home step and creates the
 * navigation manager used by the layout. SetProjectXml pushes a copy of the project document to
 * every component that manages project data while graphic updates are paused. Dispose unhooks and
 * releases the four managers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using CalraVia.Core.Exceptions;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using CalraVia.Core;
using System.Collections;
using System.Windows;
using CalraVia.Core.SDCCore;
using CalraVia.Core.CommonEnums;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterComponent;
using CalraVia.GUIMasterCommon.Reflection;
using CalraVia.Core.Reflection;
using CalraVia.SDC.Manager;
using CalraVia.Core.Logging;
using CalraVia.SDC.Model;
using CalraVia.SDC.Localization;
using CalraVia.Core.Resources;
using CalraVia.SdcComponent.Interfaces;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Validation.ProjectsValidity;
using DatabaseManager = CalraVia.Database.Manager.src.DatabaseManager;
using CalraVia.Localizer.Manager;
using CalraVia.SdcComponent;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Utility;
using CalraVia.GUI.Template.v2;
using CalraVia.Core.Misc;
using SetProjectXmlAction = CalraVia.SdcComponent.Interfaces.SetProjectXmlAction;

namespace CalraVia.SDC
{
    /// <summary>
    /// Adapter between the GUI master host and the SDC components. The host reaches it through
    /// IncomingCallHandler and the IManageProjectXml members. The four manager fields hold all
    /// shared state, and every private method reads the current step from _stepManager.
    /// </summary>
    public class SDCManager : CalraVia.GUIMasterComponent.GUIMasterComponent, CalraVia.GUIMasterComponent.Interfaces.IManageProjectXml
    {
        #region --- Constructor ---
        /// <summary>
        /// Builds the managers from the configuration file but creates no components.
        /// InitComponents has to be called before the control is usable. Throws a localized
        /// BTException when the configuration file does not exist.
        /// </summary>
        public SDCManager(BTThemeParser themeParser, string brand, string applicationName, string basePath, string workingFolder,
            TxtResourceManager rm, string xmlSDCPath, string langCode, bool textId, int logLevel, Logger logger)
        {


            // Static and therefore shared by every SDCManager instance. It is set first because
            // CreateSDCConstructorParameters and ChangeLanguage read it later.
            SDCUtility.Tp = themeParser;

            this._myLogger = logger;
            this._langCode = langCode;
            this._brand = brand;
            this._textId = textId;
            this._logLevel = logLevel;
            this._applicationName = applicationName;
            this._basePath = basePath;
            this._workingFolder = workingFolder;

            // Stays null until the property is set from outside. While it is null, InitSDCControl
            // skips the localization step for ILocalizable components.
            LocalizationStrings = null;

            // The language is set before the file check so that the not-found message below is
            // already localized.
            Localize.SetLanguage(rm, langCode);

            // Per Path.Combine, if xmlSDCPath is rooted it replaces _basePath entirely; otherwise
            // it is resolved relative to _basePath.
            _xmlSDCPath = Path.Combine(_basePath, xmlSDCPath);
            // The explicit check turns a missing file into a BTException with a localized message,
            // instead of the exception XmlDocument.Load would raise.
            if (!File.Exists(_xmlSDCPath))
            {
                throw new BTException(string.Format(Localize.GetString("err.confFileNotFound"), _xmlSDCPath));
            }

            // The same loaded document is handed to both the StepManager and the
            // SDCComponentManager below.
            XmlDocument prj = new XmlDocument();
            prj.Load(_xmlSDCPath);

            _stepManager = new CalraVia.SDC.Manager.StepManager(prj);
            // The control is built with the StepManager's SdcMode, so the StepManager has to be
            // created first.
            _controlManager = new CalraVia.SDC.Manager.SDCControlManager(new SDCControl(_stepManager.SdcMode));
            _componentManager = new CalraVia.SDC.Manager.SDCComponentManager(prj);

            // Navigation handlers are not attached here: the NavigationManager only exists after
            // SetTabLayout or SetWizardLayout runs during InitComponents.
            AssignEventHandlerToStepManager();
            AssignEventHandlerToComponentManager();
            AssignEventHandlerToControlManager();
        }
        #endregion -- Constructor ---

        #region --- IncomingCallHandler ---

        /// <summary>
        /// Dispatches a host call by methodKey. A null required parameter returns InvalidParameters
        /// and an unknown key returns MethodKeyNotFound. A missing dictionary key makes the indexer
        /// throw KeyNotFoundException, which the catch turns into ExecutionFailure with the
        /// exception placed in returnValue. Any exception from the called method ends the same way.
        /// </summary>
        public override IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            IncomingCallResult wReturn;

            try
            {
                // returnValue is an out parameter, so it is assigned before the switch; the early
                // InvalidParameters and MethodKeyNotFound returns rely on this.
                returnValue = null;

                switch (methodKey)
                {
                    case "retrieveWritableParameters":
                        returnValue = RetrieveWritableParameters();
                        break;
                    case "GetLeafDescriptionMapping":
                        returnValue = GetLeafDescriptionMapping();
                        break;
                    case "ResetNodeStyleToDefault":
                        ResetNodeStyleToDefault();
                        break;
                    case "StopComponents":
                        StopComponents();
                        break;
                    case "SetMhzFileName":
                        // The null test only catches a key that is present with a null value. An
                        // absent key throws and ends in the catch block.
                        if (parameters["mhzFileName"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        SetMhzFileName((string)parameters["mhzFileName"]);
                        break;
                    case "SetWorkingFolder":
                        if (parameters["workingFolder"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        SetWorkingFolder((string)parameters["workingFolder"]);
                        break;
                    case "StartComponents":
                        StartComponents();
                        break;
                    case "ProjectSaved":
                        ProjectSaved();
                        break;
                    case "ExportCSV":
                        if (parameters["defaultPath"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        ExportCSV((string)parameters["defaultPath"]);
                        break;
                    case "UpdateValues":
                        if (parameters["htValues"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        if (parameters["parameterTypes"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        // Both casts must match the boxed types exactly, otherwise an
                        // InvalidCastException ends in ExecutionFailure.
                        UpdateValues((Hashtable)parameters["htValues"], (ConvertionParameterTypes)parameters["parameterTypes"]);
                        break;
                    case "GetCustomErrors":
                        returnValue = GetCustomErrors();
                        break;
                    case "ValidityItemDoubleClick":
                        if (parameters["item"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        ValidityItemDoubleClick((ValidityItem)parameters["item"]);
                        break;
                    case "VMValidityItemStepEnabled":
                        if (parameters["item"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        returnValue = this.IsValidityItemStepEnabled((ValidityItem)parameters["item"]);
                        break;
                    case "SetProjectXml":
                        // The overload is chosen by entry count. Exactly two entries (prj, action)
                        // call the form without an excluded manager. Any other count, for example
                        // three entries, also requires managerNotInvolved and excludes that
                        // component from the update.
                        if (parameters.Count == 2)
                        {
                            if (parameters["prj"] == null ||
                                parameters["action"] == null)
                            {
                                return IncomingCallResult.InvalidParameters;
                            }
                            SetProjectXml((XmlDocument)parameters["prj"], (SetProjectXmlAction)parameters["action"]);
                        }
                        else
                        {
                            if (parameters["prj"] == null ||
                                parameters["action"] == null ||
                                parameters["managerNotInvolved"] == null)
                            {
                                return IncomingCallResult.InvalidParameters;
                            }
                            // Unboxing with (int) requires the value to be a boxed int; a long or
                            // short would throw here.
                            SetProjectXml((XmlDocument)parameters["prj"], (int)parameters["managerNotInvolved"], (SetProjectXmlAction)parameters["action"]);
                        }
                        break;
                    case "Set61KOSysAddress":
                        if (parameters["sysAddress"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        Set61KOSysAddress((string)parameters["sysAddress"]);
                        break;
                    case "Reset61KOSysAddress":
                        Reset61KOSysAddress();
                        break;
                    case "StartWait":
                        StartWait();
                        break;
                    case "Show":
                        Show();
                        break;
                    case "Hide":
                        Hide();
                        break;
                    case "EndWait":
                        EndWait();
                        break;
                    case "ChangeLanguage":
                        // langCode and newMasterRes are mandatory. currentDeviceResManager is
                        // optional, and when it is absent the language-changeable components are
                        // not told about the change.
                        if (parameters["langCode"] == null || parameters["newMasterRes"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        TxtResourceManager currDev = null;
                        if (parameters.ContainsKey("currentDeviceResManager"))
                        {
                            currDev = (TxtResourceManager)parameters["currentDeviceResManager"];
                        }
                        ChangeLanguage((string)parameters["langCode"], (TxtResourceManager)parameters["newMasterRes"], currDev);
                        break;
                    case "ProjectValidated":
                        if (parameters["val"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        ProjectValidated((ProjectValidityGroup)parameters["val"]);
                        break;
                    case "SetGuiItemsStatus":
                        if (parameters["nodes"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        SetGuiItemsStatus((List<GUIItemStatus>)parameters["nodes"]);
                        break;
                    case "ProjectSaving":
                        ProjectSaving();
                        break;
                    case "Dispose":
                        Dispose();
                        break;
                    case "ReDraw":
                        ReDraw();
                        break;
                    case "GoToStep":
                        if (parameters["index"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        GoToStep((int)parameters["index"]);
                        break;
                    case "InitComponents":
                        InitComponents();
                        break;
                    case "GUIControlTabIndex":
                        if (parameters["index"] == null)
                        {
                            return IncomingCallResult.InvalidParameters;
                        }
                        // Sdc is null after Dispose, so this line then throws and the call reports
                        // ExecutionFailure.
                        Sdc.TabIndex = (int)parameters["index"];
                        break;
                    case "GetSdcComponentsId":
                        returnValue = GetSDCComponentsId();
                        break;
                    case "StartUpdates":
                        StartUpdates();
                        break;
                    case "StopUpdates":
                        StopUpdates();
                        break;
                    // Returns before wReturn is set, so an unknown key never reaches the OK
                    // assignment below.
                    default:
                        return IncomingCallResult.MethodKeyNotFound;
                }
                // Reached only through a break in the switch, meaning the called method returned
                // without throwing.
                wReturn = IncomingCallResult.OK;
            }
            catch (Exception ex)
            {
                // The exception object itself is handed back to the host as the return value.
                returnValue = ex;
                wReturn = IncomingCallResult.ExecutionFailure;
            }

            return wReturn;

        }

        #endregion --- IncomingCallHandler ---

        #region --- Public Methods ---
        /// <summary>
        /// Returns the WPF control owned by the control manager; this is null after Dispose.
        /// </summary>
        public override System.Windows.Controls.UserControl GetWpfControlGUI()
        {
            return Sdc;
        }

        /// <summary>
        /// Only the WPF surface is provided; asking for a Windows Forms control always throws.
        /// </summary>
        public override object GetWFormsControlGUI()
        {
            throw new NotImplementedException();
        }
        #endregion  --- Public Methods ---

        #region --- Properties ---
        /// <summary>
        /// Null-safe view of the control manager's control, so callers get null rather than an
        /// exception after Dispose has cleared _controlManager.
        /// </summary>
        public SDCControl Sdc
        {
            get
            {
                if (this._controlManager != null)
                    return this._controlManager.Sdc;

                return null;
            }
        }

        /// <summary>
        /// List applied to every ILocalizable component when it is created in InitSDCControl, and
        /// to all of them through SetLocalizationStrings.
        /// </summary>
        public List<string> LocalizationStrings { get; set; }
        #endregion --- Properties ---

        #region --- Private Methods ---

        #region Helpers
        /// <summary>
        /// Converts the core enum into the SdcComponent.Interfaces enum. Because wAction has that
        /// type, overload resolution sends the call to the public overload that copies the
        /// document.
        /// </summary>
        public void SetProjectXml(object sender, XmlDocument projectXml, CalraVia.Core.CommonEnums.SetProjectXmlAction action, Dictionary<string, object> additionalParameters)
        {
            CalraVia.SdcComponent.Interfaces.SetProjectXmlAction wAction = SDCCommonUtils.ConvertSetProjectXmlAction(action);
            this.SetProjectXml(sender, projectXml, wAction, additionalParameters);
        }

        /// <summary>
        /// Every component is notified, including those of steps other than the one being left.
        /// </summary>
        private void StepChanging()
        {
            _componentManager.GetAllSDCComponents().ForEach(component => component.StepChanging());
        }

        private void StepChanged()
        {
            _componentManager.GetAllSDCComponents().ForEach(component => component.StepChanged());
        }

        /// <summary>
        /// Does nothing in single-step style, where no NavigationManager is created. Wizard style
        /// refreshes the position and the back/next availability. Tab style refreshes which tabs
        /// are enabled.
        /// </summary>
        private void UpdateNavigationStatus()
        {
            if (_navigationManager == null)
                return;

            // Any other style reported by the navigation manager leaves navigation unchanged.
            if (_navigationManager.GetStyle == SDCStyle.Wizard)
            {
                _navigationManager.UpdateNavigationButtons(
                    _stepManager.CurrentStep.Position,
                    _stepManager.CanMovePrevious(),
                    _stepManager.CanMoveNext());
            }
            else if (_navigationManager.GetStyle == SDCStyle.Tab)
            {
                // Tab visibility is driven by the per-step enable status that SetProjectXml
                // recalculates from the project.
                _navigationManager.UpdateTabVisibility(_stepManager.GetValidStepEnableStatus());
            }
        }

        /// <summary>
        /// Delivers one event to one subscriber by id and returns that subscriber's answer. A
        /// failure is handed to CollectException and the method returns null. It only propagates if
        /// the host error event itself fails.
        /// </summary>
        private object RunEvent(Event e, Dictionary<string, object> parameters, int subscriberId)
        {
            try
            {
                SDCComponent s = _componentManager.GetComponent(subscriberId);

                // The subscriber receives the event type and the publisher's own parameters
                // dictionary, not a copy.
                return s.ManageEvent(e.EventType, parameters);
            }
            catch (Exception ex)
            {
                CollectException(this, ex);
            }
            return null;
        }

        /// <summary>
        /// Subscribers in other steps are served first and their results are discarded. The value
        /// returned is the one produced by the same-step subscribers.
        /// </summary>
        private object RunEvent(Event e, Dictionary<string, object> parameters)
        {
            #region Run event for subscriber in other steps

            // The publisher id and event type together select the subscriber lists kept by the
            // step manager.
            List<int> subscribersOtherSteps = _stepManager.GetSubscribersOtherSteps(e.PublisherId, e.EventType);

            RunEventInternal(e, parameters, subscribersOtherSteps);

            #endregion Run event for subscriber in other steps

            List<int> subscribers = _stepManager.GetSubscribers(e.PublisherId, e.EventType);
            return RunEventInternal(e, parameters, subscribers);
        }

        /// <summary>
        /// Narrows the subscriber list where needed, acknowledges publishers that have no
        /// subscriber, then calls each remaining subscriber in order. Only the last answer
        /// survives: with subscribers [3, 7] the result is whatever component 7 returns.
        /// </summary>
        private object RunEventInternal(Event e, Dictionary<string, object> parameters, List<int> subscribers)
        {
            // May replace the list with a single subscriber, as NodeClicked does.
            subscribers = DoSdcActionsOnEvent(e, parameters, subscribers);

            // Runs before the null check so that a null list also triggers the acknowledgement.
            SendAckToPublisherIfNoSubscriberDefined(e, parameters, subscribers);

            if (subscribers == null)
                return null;

            object rObj = null;
            // Each lambda run overwrites rObj, which is why only the final subscriber's value is
            // returned.
            subscribers.ForEach(subscriber => rObj = RunEvent(e, parameters, subscriber));

            return rObj;
        }

        /// <summary>
        /// Acts only when the list is null or empty. A RemoveNode event with nobody listening gets
        /// AckRemoveNode sent back to its publisher, carrying the same nodeId. Every
        /// RunEventInternal call with an empty list sends one.
        /// </summary>
        private void SendAckToPublisherIfNoSubscriberDefined(Event e, Dictionary<string, object> parameters, List<int> subscribers)
        {
            if (subscribers != null && subscribers.Count > 0)
                return;

            switch (e.EventType)
            {
                // RemoveNode is the only event type that receives an acknowledgement; all other
                // types with no subscribers pass silently.
                case "RemoveNode":
                    try
                    {
                        SDCComponent component = _componentManager.GetComponent(e.PublisherId);
                        string nodeId = (string)parameters["nodeId"];
                        Dictionary<string, object> p = new Dictionary<string, object>();
                        p.Add("nodeId", nodeId);
                        // The reply carries only the nodeId; the rest of the original parameters
                        // is not forwarded.
                        component.ManageEvent("AckRemoveNode", p);
                    }
                    catch (Exception ex)
                    {
                        CollectException(this, ex);
                    }
                    break;
            }
        }

        /// <summary>
        /// Performs manager-side actions for some event types before delivery and may narrow the
        /// recipients. A null event or empty event type leaves the list untouched.
        /// </summary>
        private List<int> DoSdcActionsOnEvent(Event e, Dictionary<string, object> parameters, List<int> subscribers)
        {
            if (e == null || String.IsNullOrEmpty(e.EventType))
                return subscribers;

            switch (e.EventType)
            {
                // Without a cmpType entry the click falls through and goes to all subscribers.
                case "NodeClicked":
                    if (parameters.ContainsKey("cmpType"))
                    {
                        string tp = (string)parameters["cmpType"];

                        // The clicked component type is first made the visible one in its column
                        // of the current step.
                        SetVisibleSDCComponent(tp);

                        int finalSubscriber = -1;
                        bool found = false;

                        // If several subscribers have the requested type, the last one wins. For
                        // example, with subscribers [4, 9, 12] where 9 and 12 match, only 12
                        // receives the event.
                        foreach (int subscriber in subscribers)
                        {
                            string sType = _componentManager.GetComponentTypeById(subscriber);
                            if (sType.Equals(tp))
                            {
                                found = true;
                                finalSubscriber = subscriber;
                            }
                        }

                        // When no subscriber matches the type, the original list is returned and
                        // every subscriber receives the click.
                        if (found)
                            return new List<int>() { finalSubscriber };
                    }
                    break;
            }
            return subscribers;
        }
        /// <summary>
        /// Handles event types the manager serves itself, mostly by re-raising them to the host
        /// under a host event name. isStatic true tells _componentManager_SDCEventRaised to return
        /// this result and skip subscriber routing. The return value is the host's answer for query
        /// events and null otherwise.
        /// </summary>
        private object RunStaticEvents(string eventType, Dictionary<string, object> parameters, out bool isStatic)
        {
            isStatic = false;

            switch (eventType)
            {
                // These start and stop notifications are forwarded to the host, but isStatic stays
                // false. After forwarding they are still routed to the subscribers configured in
                // the steps.
                case "btRdStopped":
                case "btRdStarted":
                case "btWpStopped":
                case "btWpStarted":
                case "curveStarted":
                case "curveStopped":
                case "valuesMonitorStopped":
                case "valuesMonitorStarted":
                    {
                        object retValue;
                        RaiseGMCEvent(GMCKey, eventType, new Dictionary<string, object>(), out retValue);
                        break;
                    }
                // Forwarded with an empty parameter set; the host's answer is discarded.
                case "WriteableParametersRequested":
                    {
                        object retValue;
                        RaiseGMCEvent(GMCKey, eventType, new Dictionary<string, object>(), out retValue);
                        isStatic = true;
                        break;
                    }
                // Every key listed below must exist, because the indexer throws for missing keys,
                // although each value may be null. isStatic is set even without a navigation
                // manager, so in single-step style the event is consumed with no effect.
                case "ButtonsStatusChanged":
                    if (_navigationManager != null)
                    {
                        bool? backEnabled = (bool?)parameters["backEnabled"];
                        bool? aheadEnabled = (bool?)parameters["aheadEnabled"];
                        bool? upEnabled = (bool?)parameters["upEnabled"];
                        bool? downEnabled = (bool?)parameters["downEnabled"];
                        bool? copyEnabled = (bool?)parameters["copyEnabled"];
                        bool? cutEnabled = (bool?)parameters["cutEnabled"];
                        bool? pasteEnabled = (bool?)parameters["pasteEnabled"];
                        bool? rearrangeEnabled = (bool?)parameters["rearrangeEnabled"];
                        bool? skinEnabled = (bool?)parameters["skinEnabled"];
                        _navigationManager.SetBTGUIButtonsEnabled(backEnabled,
                                                                  aheadEnabled,
                                                                  upEnabled,
                                                                  downEnabled,
                                                                  copyEnabled,
                                                                  cutEnabled,
                                                                  pasteEnabled,
                                                                  rearrangeEnabled,
                                                                  skinEnabled);
                    }
                    // Marked static outside the null check, so the event never reaches
                    // subscribers.
                    isStatic = true;
                    break;
                // Both names share one handler and return the host's data for the requested
                // rendering mode.
                case "UpdateRequested":
                case "crUpdateRequested":
                    {
                        isStatic = true;

                        object mode = null;

                        // RenderingMode is preferred; arg is used only when RenderingMode is
                        // absent.
                        if (parameters.ContainsKey("RenderingMode"))
                        {
                            mode = parameters["RenderingMode"];
                        }
                        else if (parameters.ContainsKey("arg"))
                        {
                            mode = parameters["arg"];
                        }

                        // Neither key present, or a null value, is treated as a caller error.
                        if (mode == null)
                        {
                            throw new BTException("Missing mandatory parameter (renderingMode)");
                        }
                        object ho;
                        // The mode is forwarded under the lower-case key renderingMode, and the
                        // host's answer is returned to the component.
                        RaiseGMCEvent(GMCKey, "GetDataForControl", new Dictionary<string, object>() { { "renderingMode", mode } }, out ho);
                        return ho;
                    }
                // sender, componentId and projectXml are mandatory, while modifiedPaths is
                // optional and becomes null when missing. The component id reaches the host under
                // the name managerId.
                case "ProjectModified":
                    {
                        Object sender = parameters["sender"];
                        int componentId = (int)parameters["componentId"];
                        XmlDocument prjXml = (XmlDocument)parameters["projectXml"];

                        // A missing modifiedPaths entry is passed as null rather than an empty
                        // list.
                        List<string> modifiedXmlPaths = parameters.ContainsKey("modifiedPaths") ? ((List<string>)parameters["modifiedPaths"]) : null;

                        // Raised through the dedicated project-modified event, not the generic
                        // RaiseGMCEvent.
                        RaiseGMCProjectModifiedEvent(sender,
                                                     prjXml,
                                                     modifiedXmlPaths,
                                                     new Dictionary<string, object>() { { "managerId", componentId } });

                        isStatic = true;
                    }
                    break;
                // Only the sender is passed on; the host's answer is returned to the component.
                case "projectResxModified":
                    {
                        Object ob;
                        RaiseGMCProjectResxModifiedEvent(parameters["sender"], out ob);
                        isStatic = true;
                        return ob;
                    }
                case "UpdVMInterface":
                    {
                        object ob;
                        RaiseGMCEvent(GMCKey, "updVMInterface", new Dictionary<string, object>(), out ob);
                        isStatic = true;
                        break;
                    }
                // Routes a component's error through the same reporting path as manager errors, so
                // it can throw if the host cannot receive it.
                case "ErrorCollected":
                    {
                        object sender = parameters["sender"];
                        Exception exception = (Exception)parameters["exception"];

                        CollectException(sender, exception);
                        isStatic = true;
                        break;
                    }

                // Returns an id from the generator that SetProjectXml reseeds with the ids already
                // used in the project.
                case "RidRequired":
                    isStatic = true;
                    return GetNextRid();

                // This and the cases below translate a component's localization request into the
                // host event name. Where an answer is expected, they return what the host
                // answered. CreateLocalizer and changeLocalization break instead and return null.
                case "CreateLocalizer":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "createLocalizerEvent", new Dictionary<string, object>(), out ho);
                        break;
                    }
                case "ManageLocalizer":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "askManageLocalizerEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                case "IsLocalizerMonoLang":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "askIsLocalizerMonoLangEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                case "getPossibleLangsForDevice":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getPossibleLangsForDeviceEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                case "getCurrentDeviceLangCode":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getCurrentDeviceLangCodeEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                // The single parameter is copied over under the same key; a missing key throws
                // KeyNotFoundException.
                case "getCurrentDeviceDefaultLangPackCode":
                    {
                        isStatic = true;
                        object ho;
                        RaiseGMCEvent(GMCKey, "getCurrentDeviceDefaultLangPackCodeEvent", new Dictionary<string, object>()
                        {{"defaultLangPackCodeLanguagePar",parameters["defaultLangPackCodeLanguagePar"] }}
                        , out ho);
                        return ho;
                    }
                case "isCurrentDeviceSetted":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "isCurrentDeviceSettedEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                case "getPackagesByLang":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getPackagesByLangEvent", new Dictionary<string, object>()
                        {
                            {"getPackagesByLangCodePar", parameters["getPackagesByLangCodePar"]}
                        }, out ho);
                        return ho;
                    }
                // Both language code and pack id are required keys; the host answer is discarded.
                case "changeLocalization":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "changeLocalizationEvent", new Dictionary<string, object>()
                        {
                            {"changeLocalizationLangCodePar", parameters["changeLocalizationLangCodePar"]},
                            {"changeLocalizationLangPackIdPar", parameters["changeLocalizationLangPackIdPar"]}
                        }, out ho);
                        break;
                    }
                case "getManageLocalization":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getManageLocalizationEvent", new Dictionary<string, object>(), out ho);
                        return ho;
                    }
                case "GetLangPackId":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getLangPackId", new Dictionary<string, object>()
                        {
                            {"GetLangPackId_GLPar", parameters["GetLangPackId_GLPar"]}
                        }, out ho);
                        return ho;
                    }
                case "GetLangPackGL":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "getLangPackGl", new Dictionary<string, object>()
                        {
                            {"GetLangPackGL_IdPar", parameters["GetLangPackGL_IdPar"]}
                        }, out ho);
                        return ho;
                    }
                // The host's answer is returned unchanged as an object.
                case "getMainForm":
                    {
                        isStatic = true;

                        object ho;
                        RaiseGMCEvent(GMCKey, "GetMainForm", new Dictionary<string, object>(), out ho);

                        return ho;
                    }
            }
            // Unrecognised event types return null with isStatic false, so the caller goes on to
            // route them to subscribers.
            return null;
        }

        /// <summary>
        /// Public entry used with the SdcComponent enum. It reads the optional managerNotInvolved
        /// id and works on a fresh XmlDocument loaded from the caller's InnerXml. Components
        /// therefore never hold the caller's instance.
        /// </summary>
        public void SetProjectXml(object sender, XmlDocument projectXml, SetProjectXmlAction action, Dictionary<string, object> additionalParameters)
        {
            int? managerNotInvolved = null;
            if (additionalParameters != null && additionalParameters.ContainsKey("managerNotInvolved"))
            {
                managerNotInvolved = (int)additionalParameters["managerNotInvolved"];
            }

            // Reloading from the string produces an independent document, so changes the managers
            // make do not reach the caller's object.
            XmlDocument prjCopy = new XmlDocument();
            prjCopy.LoadXml(projectXml.InnerXml);

            SetProjectXml(prjCopy, managerNotInvolved, action);
        }

        /// <summary>
        /// Distributes the project to the components in a fixed order: reseed rids; reset data on
        /// NewProject; pause current-step graphics; apply the project to managers; let template
        /// managers write into it; resume graphics; recompute step state. A null document does
        /// nothing. When no manager component exists, the method returns before steps and
        /// navigation are updated.
        /// </summary>
        private void SetProjectXml(XmlDocument prj, int? managerNotInvolved, SetProjectXmlAction action)
        {
            if (prj == null)
                return;

            // The used-id set is rebuilt from scratch, so rids from a previous project do not
            // count as used and GetNextRid only avoids ids present in this document.
            _ridGenerator.ClearUsedIDs();
            List<string> usedRids = SDCUtility.RetrieveUsedRids(prj);
            usedRids.ForEach(rid => _ridGenerator.SetUsedId(rid));

            // Only a new project clears every component's data; other actions keep existing data
            // before the new document arrives.
            if (action == SetProjectXmlAction.NewProject)
            {
                _componentManager.GetAllSDCComponents().ForEach(component => component.ResetProjectData());
            }

            // When managerNotInvolved names an id, that component is looked up so its XmlIsolated
            // flag can be checked.
            SDCComponent notInvolvedComponent = null;
            if (managerNotInvolved.HasValue)
            {
                notInvolvedComponent = _componentManager.GetComponent(managerNotInvolved.Value);
            }

            // Only components on the current step are paused. The extra DisableSetProjectXmlUpd is
            // sent only when the excluded component is XmlIsolated.
            foreach (SDCComponent component in _componentManager.GetAllSDCComponents())
            {
                if (_stepManager.CurrentStep != null && component.StepId == _stepManager.CurrentStep.Id)
                {
                    component.ManageEvent("DisableGraphicUpd", null);
                    if (notInvolvedComponent != null && notInvolvedComponent.XmlIsolated)
                        component.ManageEvent("DisableSetProjectXmlUpd", null);
                }
            }

            // Managers come from every step, not only the current one.
            List<SDCComponent> managers = _componentManager.GetManageProjectSdcComponents();
            if (managers == null || managers.Count == 0)
                return;

            // With managerNotInvolved set to 5, the manager whose Id is 5 is skipped and all
            // others receive the document. Without it, every manager receives it.
            managers.ForEach(mgr =>
            {
                if (managerNotInvolved.HasValue)
                {
                    if (mgr != null && managerNotInvolved.Value != mgr.Id)
                        mgr.CallSetProjectXml(prj, action);
                }
                else
                {
                    mgr.CallSetProjectXml(prj, action);
                }
            });

            // Runs only after every manager has received the document, so the template nodes are
            // written into the same prj all of them saw.
            managers.ForEach(mgr =>
            {
                if (mgr is IManageScTemplates)
                    (mgr as IManageScTemplates).WriteScNodes(prj);
            });

            // Mirrors the pause loop: the current step's components get graphics, and where
            // applicable project-XML updates, enabled again.
            foreach (SDCComponent component in _componentManager.GetAllSDCComponents())
            {
                if (component.StepId == _stepManager.CurrentStepId)
                {
                    component.ManageEvent("EnableGraphicUpd", null);
                    if (notInvolvedComponent != null && notInvolvedComponent.XmlIsolated)
                        component.ManageEvent("EnableSetProjectXmlUpd", null);
                }
            }

            // Enable status is recomputed from the new project first, so the enabled-step count
            // below reflects it.
            _stepManager.UpdateEnableStatusOfSteps(prj);

            // Skipped in single-step style, which has no navigation manager.
            if (_navigationManager != null)
                _navigationManager.UpdateNumberOfEnabledSteps(_stepManager.GetNumberOfEnabledSteps());

            // Positions are refreshed before UpdateNavigationStatus, which reads
            // CurrentStep.Position in wizard style.
            _stepManager.UpdateStepsPosition();
            UpdateNavigationStatus();
        }

        /// <summary>
        /// Reports an error to the host through the GMC error event and otherwise swallows it. It
        /// throws only when raising that event fails. A BTException is then rethrown as it is, and
        /// any other exception is replaced by a localized generic BTException.
        /// </summary>
        private void CollectException(object sender, Exception exception)
        {
            EventAssignmentStatus retStatus = RaiseGMCErrorEvent(GMCKey, sender, exception);

            // Any status other than Failure counts as delivered and the exception goes no further.
            if (retStatus == EventAssignmentStatus.Failure)
            {
                //error during raising of ErrorEvent, propagate exception
                if (exception is BTException)
                {
                    throw exception;
                }
                //else resource generic error with exception propagation
                throw new BTException(Localize.GetString("err.UnableInit"));
            }
        }

        /// <summary>
        /// Creates components in the order the step manager returns the models.
        /// </summary>
        private void InitAllSDCControls(IEnumerable<SDCComponentModel> controlList)
        {
            foreach (SDCComponentModel ctrl in controlList)
            {
                InitSDCControl(ctrl);
            }
        }

        /// <summary>
        /// Builds, registers and initializes one component. Models on an already invalid step are
        /// skipped. A creation failure is shown to the user, logged, and marks the whole step
        /// invalid instead of propagating.
        /// </summary>
        private void InitSDCControl(SDCComponentModel ctrl)
        {
            Step step = _stepManager.GetStep(ctrl.StepId);

            // Once a step is marked invalid below, later models for the same step are skipped
            // here.
            if (!step.Valid)
            {
                return;
            }

            SDCComponent component;
            try
            {
                // Loading or type errors thrown by CreateSDCComponent are caught just below.
                component = CreateSDCComponent(ctrl);
            }
            catch (Exception ex)
            {
                // A message box is shown on the UI and execution waits for it before logging and
                // continuing with the next model.
                System.Windows.MessageBox.Show(ex.Message, _applicationName, MessageBoxButton.OK, MessageBoxImage.Warning);
                _myLogger.Log(ex.Message);

                #region --- Set invalid step ---
                // Marking the step invalid affects every component model that belongs to the step,
                // not only the failed one.
                _stepManager.SetStepNotValid(ctrl.StepId);
                #endregion

                return;
            }

            // The component is registered under its control type before Init runs.
            _componentManager.Add(component, ctrl.ControlType);

            component.StepId = ctrl.StepId;

            // Strings are pushed before Init, and only when the list has been set.
            if (component is ILocalizable && LocalizationStrings != null)
            {
                (component as ILocalizable).SetLocalizationString(LocalizationStrings);
            }


            #region --- Init control ---
            // Init is the last step, after id, step and localization are in place.
            component.Init();
            #endregion
        }

        /// <summary>
        /// Applies to ILocalizable components of every step, not just the current one.
        /// </summary>
        private void SetLocalizationStringsOnEverySdcComponent()
        {
            foreach (ILocalizable ic in _componentManager.GetTSdcComponents<ILocalizable>())
            {
                ic.SetLocalizationString(LocalizationStrings);
            }
        }

        /// <summary>
        /// No-op in single-step style, where no navigation manager exists.
        /// </summary>
        private void SetWizardTooltips()
        {
            if (_navigationManager == null)
                return;

            _navigationManager.SetWizardTooltips();
        }

        /// <summary>
        /// Called after a language change so tab captions are read again.
        /// </summary>
        private void SetTabPageNames()
        {
            if (_navigationManager == null)
                return;

            _navigationManager.SetTabPageNames();
        }


        /// <summary>
        /// Reached by the host through the "GoToStep" key. Index 0 goes through GoToHome rather
        /// than a free move to position 0; any other index is a free move.
        /// </summary>
        [Obsolete("If you use GoToStep(0), use GoToFirstStep() instead")]
        private void GoToStep(int index)
        {
            // Home is chosen by the step manager and is not necessarily the step at index 0.
            if (index == 0)
            {
                GoToFirstStep();
                return;
            }

            ChangeStepByIndex(index);
        }

        /// <summary>
        /// Converts a step id to its index and performs a free move; used when a validity item
        /// lives on another step.
        /// </summary>
        private void ChangeStepById(int id)
        {
            ChangeStepByIndex(_stepManager.GetStepIndexFromStepId(id));
        }

        private void ChangeStepByIndex(int index)
        {
            ChangeStep(ChangeStepMode.Free, index);
        }


        /// <summary>
        /// Guards against a free move without an index. The other three modes ignore the index,
        /// which is passed as -1.
        /// </summary>
        private void ChangeStepByMode(ChangeStepMode changeStepMode)
        {
            if (changeStepMode == ChangeStepMode.Free)
                throw new BTException("", "[SDCManager][ChangeStepByMode]The free change mode need the index of step");

            ChangeStep(changeStepMode, -1);
        }


        /// <summary>
        /// Any IStepValidator on the current step can veto leaving it by returning false. A step
        /// without validators always allows the change.
        /// </summary>
        private bool CanChangeStep()
        {
            List<IStepValidator> lIV = _componentManager.GetTSdcComponentsByStep<IStepValidator>(_stepManager.CurrentStepId);

            foreach (IStepValidator iv in lIV)
            {
                if (!iv.CanMoveToOtherStep())
                    return false;
            }
            return true;
        }


        /// <summary>
        /// Stops the running components of the step being left, moves the step manager, then builds
        /// the new step and notifies every component. CanChangeStep is not consulted here; the veto
        /// is applied in _navigationManager_PageChanging.
        /// </summary>
        private void ChangeStep(ChangeStepMode changeStepMode, int index)
        {
            // Stopping happens before the move, while CurrentStepId still names the old step.
            StopComponents();

            switch (changeStepMode)
            {
                case ChangeStepMode.GoToHome:
                    _stepManager.GoToHome();
                    break;
                case ChangeStepMode.MovePrevious:
                    _stepManager.GoToPreviousStep();
                    break;
                case ChangeStepMode.MoveNext:
                    _stepManager.GoToNextStep();
                    break;
                case ChangeStepMode.Free:
                    _stepManager.GoToStep(index);
                    break;
            }

            // After the move, CurrentStepId names the new step, so starting, drawing and layout
            // work on it.
            GoToCurrentStep();

            // Runs after the new step is drawn, so components see the final layout.
            StepChanged();

        }

        private void GoToFirstStep()
        {
            ChangeStepByMode(ChangeStepMode.GoToHome);
        }

        #region 2014_03_08 (SDC_v3.1.40.0) Item CR-117-06_38_20140107 (SdcComponentToStep)

        /// <summary>
        /// Activates the current step in order: start its components, refresh navigation, draw each
        /// component, show the inner BT GUI buttons only if some component implements IBTGuiButton,
        /// place the controls, then run AfterAllComponentsDrawn.
        /// </summary>
        private void GoToCurrentStep()
        {
            // Only IStartStop components that are not yet running are started.
            StartComponents();
            UpdateNavigationStatus();
            #region --- Get components ---

            // Components are taken only from the step the step manager now reports as current.
            List<SDCComponent> lc = _componentManager.GetTSdcComponentsByStep<SDCComponent>(_stepManager.CurrentStepId);

            bool theresBtGuiButton = false;

            foreach (SDCComponent c in lc)
            {
                // A single IBTGuiButton component on the step is enough to show the inner buttons.
                if (c is IBTGuiButton)
                    theresBtGuiButton = true;

                c.Draw();
            }

            // Single-step style has no navigation manager, so button visibility is not touched
            // there.
            if (_navigationManager != null)
                _navigationManager.SetBTGUIButtonsVisibility(theresBtGuiButton);
            #endregion Get components
            // Controls are placed only after every component has drawn.
            AddControlsOfTheStepToLayout();


            // After all components have called their render method
            // we can run the 'AfterAllComponentsDrawn' for each component
            foreach (SDCComponent c in lc)
            {
                c.AfterAllComponentsDrawn();
            }
        }



        /// <summary>
        /// Rebuilds the control area for the current step column by column. A column or splitter
        /// panel is given a control only when it holds exactly one component. Columns with several
        /// components stay empty until NodeClicked makes one visible through
        /// SetVisibleSDCComponent. The column-to-visible-component map is stored on the step at the
        /// end.
        /// </summary>
        private void AddControlsOfTheStepToLayout()
        {
            CalraVia.SDC.Model.Step s = _stepManager.CurrentStep;
            Hashtable htColVis = new Hashtable();

            // Tab order runs across all columns and panels in layout order. For example, a
            // single-component column gets 0, the panels of a following splitter get 1 and 2.
            int tmpTabIndex = 0;

            // The area is shared by all steps, so the previous step's split containers, controls
            // and column styles are removed first.
            _controlManager.RemoveSplitContainerControls();
            _controlManager.ClearControlsFromControlArea();
            _controlManager.ClearColumnsStyleFromControlArea();

            // The column count is read once; columns are visited by position from 0 to count - 1.
            for (int k = s.Layout.GetNumberOfColumns(), j = 0; j < k; j++)
            {
                Column column = s.Layout.GetColumnByPosition(j);

                // Each column contributes one style built from its width type and width, whatever
                // its content.
                SizeType SizeType = SDCUtility.GetSizeType(column.WType);

                _controlManager.AddColumnStyle(SizeType, column.Width);

                // A splitter column hosts two panels, each filled like an ordinary column; other
                // columns hold their components directly.
                if (column is SplitterColumn)
                {
                    SplitterColumn splitterCol = column as SplitterColumn;

                    // The split container is created and then placed at this column's position j.
                    _controlManager.InitSplitContainer();
                    _controlManager.AddSplitContainer(j);

                    #region 1st panel
                    int firstComponent;
                    // firstComponent is the id of the panel's only component, or -1 when the panel
                    // has none or several.
                    List<SDCComponent> columnComponents = GetComponentsInTheColumn(s, splitterCol.Panel1Id, out firstComponent);

                    foreach (SDCComponent sdcComponent in columnComponents)
                    {
                        // Entries with no control at all are skipped and keep no column or panel
                        // index.
                        if (sdcComponent == null || (sdcComponent.TheControl == null && sdcComponent.TheWPFControl == null) )
                            continue;

                        // Column and panel index are stored on the component so
                        // SetVisibleSDCComponent can later re-add its control to the same place.
                        sdcComponent.Column = splitterCol;
                        sdcComponent.PanelIndex = 1;
                        object theControl;

                        if (sdcComponent.TheWPFControl != null)
                        {

                            sdcComponent.TheWPFControl.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            sdcComponent.TheWPFControl.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                            // Tab index is assigned to every control, including the ones not added
                            // to the layout.
                            sdcComponent.TheWPFControl.TabIndex = tmpTabIndex++;
                            // A single-component panel's control becomes visible; in a panel with
                            // several components every control is hidden, since the id is -1.
                            sdcComponent.TheWPFControl.Visibility = (firstComponent > 0 ? Visibility.Visible : Visibility.Hidden);

                            theControl = sdcComponent.TheWPFControl;
                        }
                        else
                        {
                            sdcComponent.TheControl.Dock = DockStyle.Fill;
                            sdcComponent.TheControl.TabIndex = tmpTabIndex++;
                            sdcComponent.TheControl.Visible = firstComponent > 0;

                            theControl = sdcComponent.TheControl;
                        }

                        // Together the two conditions mean exactly one component; a shared panel
                        // is filled later on demand.
                        if (columnComponents.Count <= 1 && firstComponent != -1)
                        {
                            _controlManager.AddControlToSplitContainer(theControl, 1);
                        }
                    }
                    // Hashtable.Add throws ArgumentException on a duplicate key, so panel and
                    // column ids must be unique within the step.
                    htColVis.Add(splitterCol.Panel1Id, firstComponent);
                    #endregion

                    #region 2nd panel
                    int secondComponent;
                    // Same rule as panel 1: secondComponent is -1 unless the panel has exactly one
                    // component.
                    List<SDCComponent> columnComponents2 = GetComponentsInTheColumn(s, splitterCol.Panel2Id, out secondComponent);

                    foreach (SDCComponent sdcComponent in columnComponents2)
                    {
                        if (sdcComponent == null || (sdcComponent.TheControl == null && sdcComponent.TheWPFControl == null))
                            continue;

                        sdcComponent.Column = splitterCol;
                        // PanelIndex 2 routes later re-adds to the second panel.
                        sdcComponent.PanelIndex = 2;

                        object theControl;

                        if (sdcComponent.TheWPFControl != null)
                        {
                            sdcComponent.TheWPFControl.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            sdcComponent.TheWPFControl.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                            sdcComponent.TheWPFControl.TabIndex = tmpTabIndex++;
                            sdcComponent.TheWPFControl.Visibility = (secondComponent > 0 ? Visibility.Visible : Visibility.Hidden);

                            theControl = sdcComponent.TheWPFControl;
                        }
                        else
                        {
                            sdcComponent.TheControl.Dock = DockStyle.Fill;
                            sdcComponent.TheControl.TabIndex = tmpTabIndex++;
                            sdcComponent.TheControl.Visible = secondComponent > 0;

                            theControl = sdcComponent.TheControl;
                        }

                        // Adds the control only when the second panel has exactly one component.
                        if (columnComponents2.Count <= 1 && secondComponent != -1)
                        {
                            _controlManager.AddControlToSplitContainer(theControl, 2);
                        }
                    }
                    // Panel 2 ids share the key space with panel 1 and plain column ids.
                    htColVis.Add(splitterCol.Panel2Id, secondComponent);
                    #endregion

                    // The split container is formatted once both panels are filled.
                    _controlManager.FormatSplitContainer(splitterCol);
                }
                else
                {
                    int visibleComp;
                    // Ordinary columns follow the same rule with visibleComp.
                    List<SDCComponent> columnComponents = GetComponentsInTheColumn(s, column.Id, out visibleComp);

                    foreach (SDCComponent sdcComponent in columnComponents)
                    {
                        if (sdcComponent == null || (sdcComponent.TheControl == null && sdcComponent.TheWPFControl == null))
                            continue;

                        // PanelIndex is not set for ordinary columns; SetVisibleSDCComponent uses
                        // Column.Order for them instead.
                        sdcComponent.Column = column;

                        object theControl;

                        if (sdcComponent.TheWPFControl != null)
                        {
                            sdcComponent.TheWPFControl.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            sdcComponent.TheWPFControl.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                            sdcComponent.TheWPFControl.TabIndex = tmpTabIndex++;
                            sdcComponent.TheWPFControl.Visibility = (visibleComp > 0 ? Visibility.Visible : Visibility.Hidden);

                            theControl = sdcComponent.TheWPFControl;
                        }
                        else
                        {
                            sdcComponent.TheControl.Dock = DockStyle.Fill;
                            sdcComponent.TheControl.TabIndex = tmpTabIndex++;
                            sdcComponent.TheControl.Visible = visibleComp > 0;

                            theControl = sdcComponent.TheControl;
                        }


                        // The control is inserted at the column's Order in the control area.
                        if (columnComponents.Count <= 1 && visibleComp != -1)
                        {
                            _controlManager.AddControl(theControl, column.Order);
                        }

                    }
                    // The id stored here is the visible component when the column holds exactly
                    // one, otherwise -1.
                    htColVis.Add(column.Id, visibleComp);
                }
            }


            // Replaces the step's map wholesale each time the step is shown.
            s.HtColumnIdVisibleComponentId = htColVis;
        }



        /// <summary>
        /// Returns the components placed in the column or panel. It reports the visible component
        /// as the only one's id, so one component with Id 8 gives 8, while zero or two components
        /// give -1.
        /// </summary>
        private List<SDCComponent> GetComponentsInTheColumn(CalraVia.SDC.Model.Step step, int columnId, out int visibleComponentId)
        {
            List<SDCComponent> comps = this._componentManager.GetComponents(step.GetSDCComponentIdsFromColumnId(columnId));

            // A null list also yields -1.
            if (comps == null || comps.Count != 1)
                visibleComponentId = -1;
            else
                visibleComponentId = comps[0].Id;

            return comps;
        }


        #endregion Item CR-117-06_38_20140107 (SdcComponentToStep)


        /// <summary>
        /// Picks the layout from the configured style. Single-step creates no NavigationManager,
        /// which turns every navigation helper into a no-op.
        /// </summary>
        private void SetSDCLayout()
        {
            switch (_stepManager.Style)
            {
                case SDCStyle.SingleStep:
                    _controlManager.SetSingleStepLayout(_stepManager.SdcMode);
                    break;
                case SDCStyle.Tab:
                    SetTabLayout();
                    break;
                case SDCStyle.Wizard:
                    SetWizardLayout();
                    break;
                // Any style outside the three supported ones stops InitComponents here.
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Tabs are built from the list of available steps, and handlers are attached before the
        /// control manager uses the navigation manager.
        /// </summary>
        private void SetTabLayout()
        {
            _navigationManager = new NavigationManager(SDCStyle.Tab, _stepManager.GetAvailableSteps());

            AssignEventHandlerToNavigationManager();

            _controlManager.SetTabLayout(_navigationManager, _stepManager.SdcMode);
        }
        private void SetWizardLayout()
        {
            // The wizard is built from the counts of available and enabled steps rather than the
            // step list.
            _navigationManager = new NavigationManager(SDCStyle.Wizard, _stepManager.GetNumberOfAvailableSteps(), _stepManager.GetNumberOfEnabledSteps());

            AssignEventHandlerToNavigationManager();

            _controlManager.SetWizardLayout(_navigationManager, _stepManager.SdcMode);
        }

        /// <summary>
        /// Create and return the specified SDCComponent.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private SDCComponent CreateSDCComponent(SDCComponentModel ctrl)
        {
            // The component's assembly is loaded before its descriptor is looked up by the same
            // control type name.
            _componentManager.LoadAssembly(ctrl.ControlType);

            Component c;
            _componentManager.GetComponentByName(ctrl.ControlType, out c);
            object compObj;
            Exception ex;
            // The descriptor and the constructor value array are passed to the loader; a failure
            // comes back as false plus an optional exception.
            bool loaded = _componentManager.TryLoadComponent(c, CreateSDCConstructorParameters(ctrl), out compObj, out ex);

            // A BTException from the loader is rethrown as it is; any other failure becomes a
            // localized interface error naming the component.
            if (!loaded)
            {
                if (ex != null && ex is BTException)
                {
                    throw ex;
                }
                else
                {
                    throw new BTException(String.Format(Localize.GetString("err.InterfaceError"), c.Name));
                }
            }

            // A loaded object that is not an SDCComponent is rejected with the same interface
            // error.
            if (!(compObj is SDCComponent))
            {
                throw new BTException(String.Format(Localize.GetString("err.InterfaceError"), c.Name));
            }

            _myLogger.Log(string.Format(Localize.GetString("err.LoadCorrectlyDone"), c.Name));

            SDCComponent wI = (compObj as SDCComponent);
            // Id and step come from the configuration model, not from the loaded assembly.
            wI.Id = ctrl.Id;
            wI.StepId = ctrl.StepId;
            // Copied from the descriptor; SetProjectXml reads this flag to decide on
            // DisableSetProjectXmlUpd.
            wI.XmlIsolated = c.XmlIsolated;

            // Runs last, after identity fields are set.
            SetCustomProperties(wI, c);

            return wI;
        }

        /// <summary>
        /// Every property name listed by the descriptor is set on the new component through
        /// reflection.
        /// </summary>
        private void SetCustomProperties(object obj, Component c)
        {
            c.Properties.ForEach(property =>
            {
                SetCustomProperty(obj, property);
            }
            );
        }

        /// <summary>
        /// The value comes from GetCustomPropertyValue, so a name it does not recognise is set to
        /// null.
        /// </summary>
        private void SetCustomProperty(object obj, string property)
        {
            ReflectionHelper.SetProperty(obj, property, GetCustomPropertyValue(property));
        }

        /// <summary>
        /// Maps a descriptor property name to a value held by this manager or read from
        /// AppFolderManager and GlobalProperties.
        /// </summary>
        private object GetCustomPropertyValue(string propertyName)
        {
            switch (propertyName)
            {
                case "TmpMhzPath":
                    return _tmpMhzPath;
                case "MhzPath":
                    return _mhzPath;
                case "SkinRepoFolder":
                    return AppFolderManager.GetFolder(FolderTypes.SkinRepoFolder);
                case "SkinContentFolder":
                    return AppFolderManager.GetFolder(FolderTypes.SkinContentFolder);
                case "TmpFolder":
                    return AppFolderManager.GetFolder(FolderTypes.TmpFolder);
                case "DebugMode":
                    return GlobalProperties.GetDebugMode();
                case "MyDocumentFolder":
                    return AppFolderManager.MyDocumentsFolder;
                case "Brand":
                    return _brand;

            }

            // Unknown property names fall through to null.
            return null;
        }

        /// <summary>
        /// Fixed nine-value array in a fixed order; reordering it changes what each loaded
        /// component receives in each position.
        /// </summary>
        private object[] CreateSDCConstructorParameters(SDCComponentModel ctrl)
        {
            return new object[] { _applicationName, ctrl.Configuration, _langCode, _basePath, _workingFolder, _textId, SDCUtility.Tp, _myLogger, Localize.GetCallerResourceManager };
        }

        /// <summary>
        /// Makes the component of the given type the shown one in its column of the current step.
        /// Siblings in that column are hidden and the chosen control is re-added to its splitter
        /// panel or column.
        /// </summary>
        private void SetVisibleSDCComponent(string componentType)
        {
            SDCComponentModel ctrl = _stepManager.CurrentStep.GetComponentModelFromType(componentType);


            // A type with no model on the current step is ignored.
            if (ctrl == null)
            {
                return;
            }

            // The step updates its own column-to-visible mapping. The control work below runs only
            // when it returns true.
            bool doNothingMore = _stepManager.CurrentStep.SetSdcComponentVisible(ctrl.Column, ctrl.Id);

            if (!doNothingMore)
            {
                return;
            }
            // Every component id placed in the same column or panel is visited.
            List<int> SDCComponentIdInTheColumn = _stepManager.CurrentStep.GetSDCComponentIdsFromColumnId(ctrl.Column);

            foreach (int cmpId in SDCComponentIdInTheColumn)
            {
                SDCComponent tmp = _componentManager.GetComponent(cmpId);

                if (tmp == null || (tmp.TheControl == null && tmp.TheWPFControl == null))
                    continue;

                object theControl;

                // WPF controls are hidden with Visibility.Hidden and Windows Forms controls with
                // Visible = false.
                if (tmp.TheWPFControl != null)
                {
                    tmp.TheWPFControl.Visibility = (cmpId == ctrl.Id ? Visibility.Visible : Visibility.Hidden);

                    theControl = tmp.TheWPFControl;
                }
                else
                {
                    tmp.TheControl.Visible = cmpId == ctrl.Id;

                    theControl = tmp.TheControl;
                }

                // Only the chosen control is added; PanelIndex and Column were stored on it by
                // AddControlsOfTheStepToLayout.
                if (cmpId == ctrl.Id)
                {
                    if (tmp.Column is SplitterColumn)
                    {
                        _controlManager.AddControlToSplitContainer(theControl, tmp.PanelIndex);
                    }
                    else
                    {
                        _controlManager.AddControl(theControl, (tmp.Column as CalraVia.SDC.Model.Column).Order);
                    }
                }
            }
        }


        #endregion Helpers

        #region SDCComponent Events
        /// <summary>
        /// Every component is told, whatever its step.
        /// </summary>
        private void ProjectSaving()
        {
            _componentManager.GetAllSDCComponents().ForEach(component => component.ProjectSaving());
        }

        /// <summary>
        /// Every component is told after the host reports the save is done.
        /// </summary>
        private void ProjectSaved()
        {
            _componentManager.GetAllSDCComponents().ForEach(component => component.ProjectSaved());

        }

        /// <summary>
        /// Only the current step's components redraw.
        /// </summary>
        private void ReDraw()
        {
            List<SDCComponent> lc = _componentManager.GetTSdcComponentsByStep<SDCComponent>(_stepManager.CurrentStepId);
            lc.ForEach(mgr => mgr.Redraw());

        }

        /// <summary>
        /// One-time setup: creates components for every model, fails when no step is available,
        /// orders and positions steps, and selects home. It then exchanges data and collects leaf
        /// descriptions per available step, builds the layout and sets wizard tooltips. It must run
        /// before any navigation call.
        /// </summary>
        private void InitComponents()
        {
            // Creation failures inside do not throw; they mark the affected step invalid.
            InitAllSDCControls(_stepManager.GetAllControls());

            // Checked only after all components have been created.
            if (_stepManager.GetAvailableSteps().Count == 0)
                throw new BTException(Localize.GetString("err.noValidStep"));

            // Indexes and positions are updated before GoToHome so the home step is resolved
            // against them.
            _stepManager.UpdateStepsIndex();
            _stepManager.UpdateStepsPosition();
            // This selects the step but does not draw it; drawing happens in GoToCurrentStep.
            _stepManager.GoToHome();

            // Replaced on each call, so GetLeafDescriptionMapping returns null before the first
            // run.
            _htLeafDescription = new Hashtable();

            // Runs once per available step, in the order the step manager returns them.
            _stepManager.GetAvailableSteps().ForEach(step =>
            {
                _componentManager.DoDataExchange(step.Id);
                _htLeafDescription = SDCUtility.MergeLeafDescriptionHashtable(_htLeafDescription, _componentManager.GetLeafDescriptionsByStep(step.Id));
            });

            // The layout is built last, so the navigation manager sees the final set of steps.
            SetSDCLayout();

            SetWizardTooltips();
        }

        /// <summary>
        /// Stores the list and pushes it to every ILocalizable component at once.
        /// </summary>
        private void SetLocalizationStrings(List<string> locStrings)
        {
            LocalizationStrings = locStrings;

            SetLocalizationStringsOnEverySdcComponent();
        }

        /// <summary>
        /// Returns the table built in InitComponents, or null before that.
        /// </summary>
        private Hashtable GetLeafDescriptionMapping()
        {
            return _htLeafDescription;
        }

        /// <summary>
        /// Only current-step IStyle components are reset, and only when a current step exists.
        /// </summary>
        private void ResetNodeStyleToDefault()
        {
            if (_stepManager != null && _stepManager.CurrentStep != null)
                _componentManager.GetTSdcComponentsByStep<IStyle>(_stepManager.CurrentStepId).ForEach(istyle => istyle.ResetStyleToDefault());
        }

        /// <summary>
        /// Merges the writable-parameter tables of every IWriteableParametersManager across all
        /// steps into one table.
        /// </summary>
        private Hashtable RetrieveWritableParameters()
        {
            Hashtable rHt = new Hashtable();

            foreach (IWriteableParametersManager iWR in _componentManager.GetTSdcComponents<IWriteableParametersManager>())
            {
                Hashtable tHt = iWR.RetrieveWritableParameters();

                foreach (DictionaryEntry item in tHt)
                {
                    // Hashtable.Add throws ArgumentException when two components report the same
                    // key, and that failure reaches the host as ExecutionFailure.
                    rHt.Add(item.Key, item.Value);
                }
            }
            return rHt;
        }

        /// <summary>
        /// Only running IStartStop components of the current step are stopped; the null checks make
        /// this a no-op after Dispose.
        /// </summary>
        private void StopComponents()
        {
            if (_stepManager != null && _componentManager != null)
                _componentManager.GetTSdcComponentsByStep<IStartStop>(_stepManager.CurrentStepId).ForEach(mgr => { if (mgr.IsRunning()) mgr.Stop(); });
        }

        /// <summary>
        /// Every component of every step receives the file name.
        /// </summary>
        private void SetMhzFileName(string mhzFileName)
        {
            _componentManager.GetAllSDCComponents().ForEach(comp => comp.SetMHZFile(mhzFileName));
        }

        /// <summary>
        /// Every component of every step receives the new folder.
        /// </summary>
        private void SetWorkingFolder(string workingFolder)
        {
            _componentManager.GetAllSDCComponents().ForEach(comp => comp.SetWorkingFolder(workingFolder));
        }

        /// <summary>
        /// Starts only stopped IStartStop components of the current step.
        /// </summary>
        private void StartComponents()
        {
            if (_stepManager != null && _componentManager != null)
                _componentManager.GetTSdcComponentsByStep<IStartStop>(_stepManager.CurrentStepId).ForEach(mgr =>
                    {
                        // Skipping running components keeps a repeated call from starting them
                        // twice.
                        if (!mgr.IsRunning())
                        {
                            mgr.Start();
                            //28/11/2014 changes in babel fish used to avoid drop down lists blanks in smart and expert mode
                            if (mgr is IWriteableParametersManager)
                                (mgr as IWriteableParametersManager).GetWriteableParameters();
                        }
                    });
        }

        /// <summary>
        /// Only current-step IExportCsv components export, each to the same default path.
        /// </summary>
        private void ExportCSV(string defaultPath)
        {
            foreach (IExportCsv csvExporter in _componentManager.GetTSdcComponentsByStep<IExportCsv>(_stepManager.CurrentStepId))
            {
                csvExporter.ExportCSV(defaultPath);
            }
        }

        /// <summary>
        /// Pushes new values to every IUpdatableWithStartAndStop that is also an SDCComponent.
        /// viewProjectMode is true only for components on the current step.
        /// </summary>
        private void UpdateValues(Hashtable htValues, ConvertionParameterTypes parameterTypes)
        {
            foreach (IUpdatableWithStartAndStop updatable in _componentManager.GetTSdcComponents<IUpdatableWithStartAndStop>())
            {
                bool viewProjectMode;
                // Implementers that are not SDCComponent are skipped entirely.
                if (updatable is CalraVia.SdcComponent.SDCComponent)
                {
                    viewProjectMode = (updatable as CalraVia.SdcComponent.SDCComponent).StepId == _stepManager.CurrentStepId;
                    // A failure is logged per component so the remaining components still receive
                    // the values.
                    try
                    {
                        updatable.Update(htValues, viewProjectMode, parameterTypes);
                    }
                    catch (Exception ex)
                    {
                        _myLogger.Log(String.Format("Error calling Update on {0}", updatable));
                        _myLogger.LogException("[SDCManager][UpdateValues]", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Unlike UpdateValues there is no per-component catch, so the first exception stops the
        /// loop.
        /// </summary>
        private void StartUpdates()
        {
            foreach (IUpdatableWithStartAndStop updatable in _componentManager.GetTSdcComponents<IUpdatableWithStartAndStop>())
            {
                updatable.StartUpdates();
            }
        }

        /// <summary>
        /// Same as StartUpdates: the first failure ends the loop and reaches the caller.
        /// </summary>
        private void StopUpdates()
        {
            foreach (IUpdatableWithStartAndStop updatable in _componentManager.GetTSdcComponents<IUpdatableWithStartAndStop>())
            {
                updatable.StopUpdates();
            }
        }

        /// <summary>
        /// Asks every validable component for its custom errors and keeps only non-null results.
        /// </summary>
        private List<ProjectValidity> GetCustomErrors()
        {
            List<ProjectValidity> errors = new List<ProjectValidity>();
            ProjectValidity e;
            foreach (SDCComponent c in _componentManager.GetValidableSdcComponents())
            {
                e = c.CallGetCustomErrors();
                if (e != null)
                {
                    errors.Add(e);
                }
            }
            return errors;
        }

        /// <summary>
        /// Returns the ids as reported by the component manager.
        /// </summary>
        private List<int> GetSDCComponentsId()
        {
            return _componentManager.GetSDCComponentsId();
        }

        /// <summary>
        /// Reports whether the step that handles the validity item is enabled. An item no step
        /// handles counts as enabled.
        /// </summary>
        public bool IsValidityItemStepEnabled(ValidityItem item)
        {
            //Find step in which there is the alarm
            int stepId;
            object wrapper;
            SDCComponent component;
            if (!_componentManager.GetStepThatManageValdityItem(item, out stepId, out wrapper, out component))
            {
                //alarm is not managed by any step (impossible case)
                return true;
            }

            CalraVia.SDC.Model.Step step = _stepManager.GetStep(stepId);

            // The step id found above is resolved to its model.
            return step.Enabled;
        }

        /// <summary>
        /// Brings the handling component on screen, switching step if the current one does not
        /// handle the item. It passes the item to the component and forwards the resulting target
        /// to a linked component.
        /// </summary>
        private void ValidityItemDoubleClick(ValidityItem item)
        {
            //Check if the current step manage this validity item
            object wrapper;
            SDCComponent component;
            int currentStepId = _stepManager.CurrentStepId;
            // When the current step handles the item, no step change happens and the out component
            // is used directly.
            if (!_componentManager.DoesStepManageValidityItem(currentStepId, item, out wrapper, out component))
            {
                //ValidityItem is not managed by current step

                //Find step in which there is the alarm
                int stepId;
                if (!_componentManager.GetStepThatManageValdityItem(item, out stepId, out wrapper, out component))
                {
                    //alarm is not managed by any step (impossible case)
                    return;
                }
                // Switching by id performs a full step change, stopping and starting components.
                ChangeStepById(stepId);
            }

            // Only IManageValidationResult components receive the double click.
            if (component is IManageValidationResult)
            {
                object target = (component as IManageValidationResult).ValidityItemDoubleClicked(item);

                if (component is ILinkable)
                {
                    ILinkable l = component as ILinkable;
                    // A null linked id means nothing is selected elsewhere.
                    int? linkedComponentId = l.GetLinkedComponentId();

                    if (linkedComponentId != null)
                    {
                        SDCComponent linkedComponent = _componentManager.GetComponent(((ILinkable)l).GetLinkedComponentId().Value);

                        if (linkedComponent is ILinkable)
                            ((ILinkable)linkedComponent).SetSelectedObject(target);
                    }
                }
            }
        }

        /// <summary>
        /// Without an excluded manager every manager component receives the document.
        /// </summary>
        private void SetProjectXml(XmlDocument prj, SetProjectXmlAction action)
        {
            SetProjectXml(prj, null, action);
        }

        /// <summary>
        /// Wraps the int so the core overload excludes that manager.
        /// </summary>
        private void SetProjectXml(XmlDocument prj, int managerNotInvolved, SetProjectXmlAction action)
        {
            SetProjectXml(prj, new Nullable<int>(managerNotInvolved), action);
        }

        /// <summary>
        /// Every IBabelFishManager on every step receives the address.
        /// </summary>
        private void Set61KOSysAddress(string sysAddress)
        {
            _componentManager.GetTSdcComponents<IBabelFishManager>().ForEach(bm => bm.Set61KOSysAddress(sysAddress));

        }

        private void Reset61KOSysAddress()
        {
            _componentManager.GetTSdcComponents<IBabelFishManager>().ForEach(bm => bm.Reset61KOSysAddress());
        }
        /// <summary>
        /// Only current-step IWaiting components enter the waiting state; no-op after Dispose.
        /// </summary>
        private void StartWait()
        {
            if (_componentManager == null || _stepManager == null)
                return;

            _componentManager.GetTSdcComponentsByStep<IWaiting>(_stepManager.CurrentStepId).ForEach(p => p.StartWait());
        }

        /// <summary>
        /// Pairs with StartWait by calling StopWait on the current step's IWaiting components.
        /// </summary>
        private void EndWait()
        {
            if (_componentManager == null || _stepManager == null)
                return;

            _componentManager.GetTSdcComponentsByStep<IWaiting>(_stepManager.CurrentStepId).ForEach(p => p.StopWait());
        }

        /// <summary>
        /// Delegates to the control manager; throws after Dispose because there is no null check.
        /// </summary>
        private void Show()
        {
            this._controlManager.Show();
        }

        private void Hide()
        {
            this._controlManager.Hide();
        }

        /// <summary>
        /// Re-applies the theme, switches the manager's own language and refreshes navigation
        /// captions. Components are told only when a device resource manager is supplied.
        /// </summary>
        private void ChangeLanguage(string langCode, TxtResourceManager applicationResourceManager, TxtResourceManager currentDeviceRm)
        {
            // A theme failure is logged and ignored so the language change still completes.
            try
            {
                SDCUtility.Tp.ApplyTheme(Sdc);
            }
            catch (Exception ex)
            {
                _myLogger.LogException("[SDCManager][ChangeLanguage] Error applying theme to Sdc", ex);
            }

            // Must precede the caption refresh below, which reads localized strings.
            Localize.SetLanguage(applicationResourceManager, langCode);

            SetWizardTooltips();

            SetTabPageNames();

            // ILanguageChangeable components of all steps are told, not only the current step's.
            if (currentDeviceRm != null)
                _componentManager.GetTSdcComponents<ILanguageChangeable>().ForEach(comp => comp.ChangeLanguage(langCode, currentDeviceRm));

        }

        /// <summary>
        /// Passes validation results to every IManageValidationResult that is an SDCComponent.
        /// viewProjectMode is true only for the current step, and the method throws BTException if
        /// a manager is missing.
        /// </summary>
        private void ProjectValidated(ProjectValidityGroup val)
        {

            string errorMessage;
            // Both managers are null after Dispose, which makes this call fail with a logged
            // message.
            if (_stepManager == null)
            {
                errorMessage = "Internal error into SDCCManager.ProjectValidated: _stepManager is null";
                _myLogger.Log(errorMessage);
                throw new BTException("", errorMessage);
            }

            if (_componentManager == null)
            {
                errorMessage = "Internal error into SDCCManager.ProjectValidated: _componentManager is null";
                _myLogger.Log(errorMessage);
                throw new BTException("", errorMessage);
            }

            List<IManageValidationResult> lmvr = _componentManager.GetTSdcComponents<IManageValidationResult>();

            foreach (IManageValidationResult mgr in lmvr)
            {
                if (mgr is SDCComponent)
                {
                    // Same rule as UpdateValues: true only for components on the current step.
                    bool viewProjectMode = (mgr as SDCComponent).StepId == _stepManager.CurrentStepId;
                    if (mgr != null)
                        mgr.ValidationPerformed(val, viewProjectMode);
                    else
                        Console.WriteLine("mgr = null");
                }
            }
        }

        /// <summary>
        /// Filters components by the given GUI item statuses and redraws only those that changed
        /// and belong to the current step.
        /// </summary>
        private void SetGuiItemsStatus(List<GUIItemStatus> nodes)
        {

            IEnumerable<IFilterable> componentCollection = _componentManager.GetFilterableSdcComponents();

            List<SDCComponent> refreshList = new List<SDCComponent>();

            foreach (IFilterable component in componentCollection)
            {
                if (component is SDCComponent)
                {
                    SDCComponent sdc = component as SDCComponent;

                    // Filter runs first on every filterable component of every step, so all of
                    // them apply the new statuses. Only current-step ones returning true are
                    // redrawn.
                    if (component.Filter(nodes) && (sdc.StepId == _stepManager.CurrentStepId))
                    {
                        refreshList.Add(sdc);
                    }
                }

            }
            // Redrawing waits until all components have been filtered.
            refreshList.ForEach(c => c.Draw());
        }
        #endregion SDCComponent Events

        #region Manager Events

        /// <summary>
        /// Returns the next id from the generator seeded by SetProjectXml.
        /// </summary>
        string GetNextRid()
        {
            return _ridGenerator.GetNextId();
        }
        #endregion

        #region --- Initialize Managers ---

        #region --- ControlManager ---
        /// <summary>
        /// Unassign removes handlers built the same way, which works because delegates compare
        /// equal by target and method.
        /// </summary>
        void AssignEventHandlerToControlManager()
        {
            _controlManager.SdcClosed += new EventHandler(_controlManager_SdcClosed);
            _controlManager.SdcMinimized += new EventHandler(_controlManager_SdcMinimized);
            _controlManager.ControlWidthChanged += new EventHandler(_controlManager_ControlWidthChanged);
        }

        void UnassignEventHandlerToControlManager()
        {
            _controlManager.SdcClosed -= new EventHandler(_controlManager_SdcClosed);
            _controlManager.SdcMinimized -= new EventHandler(_controlManager_SdcMinimized);
            _controlManager.ControlWidthChanged -= new EventHandler(_controlManager_ControlWidthChanged);
        }
        #endregion

        #region --- StepManager ---

        /// <summary>
        /// Step-manager errors go to CollectException, and step changes are forwarded to the host.
        /// </summary>
        void AssignEventHandlerToStepManager()
        {
            _stepManager.ErrorCollected += new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
            _stepManager.StepChanged += new StepChangedEvent(_stepManager_StepChanged);
        }

        void UnassignEventHandlerToStepManager()
        {
            _stepManager.ErrorCollected -= new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
            _stepManager.StepChanged -= new StepChangedEvent(_stepManager_StepChanged);
        }
        #endregion

        #region --- SDCComponentManager ---
        /// <summary>
        /// Single entry point for every event a component raises.
        /// </summary>
        void AssignEventHandlerToComponentManager()
        {
            _componentManager.SDCEventRaised += new SDCEventHandler(_componentManager_SDCEventRaised);
        }

        void UnassignEventHandlerToComponentManager()
        {
            _componentManager.SDCEventRaised -= new SDCEventHandler(_componentManager_SDCEventRaised);
        }
        #endregion

        #region --- NavigationManager ---

        /// <summary>
        /// Called from SetTabLayout and SetWizardLayout after the navigation manager is created.
        /// </summary>
        void AssignEventHandlerToNavigationManager()
        {
            if (_navigationManager != null)
            {
                // Common
                _navigationManager.PageChanging += new PageChangingEventHandler(_navigationManager_PageChanging);
                _navigationManager.SelectedIndexChanged += new SelectedIndexChangedEventHandler(_navigationManager_SelectedIndexChanged);

                //SDCWizardGui
                _navigationManager.BTNInnerBackClick += new EventHandler(_navigationManager_BTNInnerBackClick);
                _navigationManager.BTNInnerCutClick += new EventHandler(_navigationManager_BTNInnerCutClick);
                _navigationManager.BTNInnerMoveDownClick += new EventHandler(_navigationManager_BTNInnerMoveDownClick);
                _navigationManager.BTNInnerMoveUpClick += new EventHandler(_navigationManager_BTNInnerMoveUpClick);
                _navigationManager.BTNInnerNextClick += new EventHandler(_navigationManager_BTNInnerNextClick);
                _navigationManager.BTNInnerPasteClick += new EventHandler(_navigationManager_BTNInnerPasteClick);
                _navigationManager.BTNInnerCopyClick += new EventHandler(_navigationManager_BTNInnerCopyClick);
                _navigationManager.BTNInnerRearrangeClick += new EventHandler(_navigationManager_BTNInnerRearrangeClick);
                _navigationManager.BTNInnerChangeSkinClick += new EventHandler(_navigationManager_BTNInnerChangeSkinClick);
                _navigationManager.BTNHomeClick += new EventHandler(_navigationManager_BTNHomeClick);
                _navigationManager.BTNBackClick += new EventHandler(_navigationManager_BTNBackClick);
                _navigationManager.BTNNextClick += new EventHandler(_navigationManager_BTNNextClick);
            }
        }

        /// <summary>
        /// Used by Dispose before the navigation manager is released.
        /// </summary>
        void UnassignEventHandlerToNavigationManager()
        {
            if (_navigationManager != null)
            {
                // Common
                _navigationManager.PageChanging -= new PageChangingEventHandler(_navigationManager_PageChanging);
                _navigationManager.SelectedIndexChanged -= new SelectedIndexChangedEventHandler(_navigationManager_SelectedIndexChanged);

                //SDCWizardGui
                _navigationManager.BTNInnerBackClick -= new EventHandler(_navigationManager_BTNInnerBackClick);
                _navigationManager.BTNInnerCutClick -= new EventHandler(_navigationManager_BTNInnerCutClick);
                _navigationManager.BTNInnerMoveDownClick -= new EventHandler(_navigationManager_BTNInnerMoveDownClick);
                _navigationManager.BTNInnerMoveUpClick -= new EventHandler(_navigationManager_BTNInnerMoveUpClick);
                _navigationManager.BTNInnerNextClick -= new EventHandler(_navigationManager_BTNInnerNextClick);
                _navigationManager.BTNInnerPasteClick -= new EventHandler(_navigationManager_BTNInnerPasteClick);
                _navigationManager.BTNInnerCopyClick -= new EventHandler(_navigationManager_BTNInnerCopyClick);
                _navigationManager.BTNInnerRearrangeClick -= new EventHandler(_navigationManager_BTNInnerRearrangeClick);
                _navigationManager.BTNInnerChangeSkinClick -= new EventHandler(_navigationManager_BTNInnerChangeSkinClick);
                _navigationManager.BTNHomeClick -= new EventHandler(_navigationManager_BTNHomeClick);
                _navigationManager.BTNBackClick -= new EventHandler(_navigationManager_BTNBackClick);
                _navigationManager.BTNNextClick -= new EventHandler(_navigationManager_BTNNextClick);
            }
        }

        #endregion

        #region --- Event Handler ---

        #region SDCComponentManager
        /// <summary>
        /// _componentManager_SDCEventRaised is needed to run an event from SDCManager and send it to the GUIMaster
        /// </summary>
        /// <param name="eventType"></param>
        /// <param name="idPublisher"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        private object _componentManager_SDCEventRaised(string eventType, int idPublisher, Dictionary<string, object> parameters)
        {
            // Static events are tried first; a static event never reaches configured subscribers.
            bool isStatic;
            object ret = RunStaticEvents(eventType, parameters, out isStatic);

            if (isStatic)
                return ret;

            // Event definitions of the publisher in other steps run first and their results are
            // ignored.
            List<Event> le = _stepManager.GetEventsOtherSteps(idPublisher, eventType);

            if (le != null)
                foreach (Event e in le)
                {
                    RunEvent(e, parameters);
                }

            // Only the same-step event's result is returned; without one the answer is null.
            Event e1 = _stepManager.GetEvent(idPublisher, eventType);

            return e1 != null ? RunEvent(e1, parameters) : null;
        }

        /// <summary>
        /// _navigationManager_BTNInnerCopyClick need to call the Copy method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerCopyClick(object sender, EventArgs e)
        {
            // Each inner button acts only on the current step's IBTGuiButton components; other
            // steps are not affected.
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Copy());
        }

        /// <summary>
        /// _navigationManager_BTNInnerPasteClick need to call the Paste method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerPasteClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Paste());
        }

        /// <summary>
        /// _navigationManager_BTNInnerNextClick need to call the Next method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerNextClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Next());
        }

        /// <summary>
        /// _navigationManager_BTNInnerMoveUpClick need to call the Up method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerMoveUpClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Up());
        }

        /// <summary>
        /// _navigationManager_BTNInnerMoveDownClick need to call the Down method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerMoveDownClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Down());
        }

        /// <summary>
        /// _navigationManager_BTNInnerCutClick need to call the Cut method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerCutClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Cut());
        }

        /// <summary>
        /// _navigationManager_BTNInnerBackClick need to call the Prev method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerBackClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Prev());
        }

        /// <summary>
        /// _navigationManager_BTNInnerRearrangeClick need to call the Rearrange method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerRearrangeClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.Rearrange());
        }

        /// <summary>
        /// _navigationManager_BTNInnerChangeSkinClick need to call the ChangeSkin method of IBTGuiButton's classes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _navigationManager_BTNInnerChangeSkinClick(object sender, EventArgs e)
        {
            _componentManager.GetTSdcComponentsByStep<IBTGuiButton>(_stepManager.CurrentStepId).ForEach(btGuiManager => btGuiManager.ChangeSkin());
        }

        #endregion

        #region NavigationManager
        /// <summary>
        /// Back, next and home go through ChangeStepByMode, which skips the CanChangeStep check.
        /// </summary>
        void _navigationManager_BTNNextClick(object sender, EventArgs e)
        {
            ChangeStepByMode(ChangeStepMode.MoveNext);
        }

        void _navigationManager_BTNBackClick(object sender, EventArgs e)
        {
            ChangeStepByMode(ChangeStepMode.MovePrevious);
        }

        void _navigationManager_BTNHomeClick(object sender, EventArgs e)
        {
            ChangeStepByMode(ChangeStepMode.GoToHome);
        }
        /// <summary>
        /// Called before a page change; returns false to veto it. Components hear StepChanging only
        /// when the change is allowed.
        /// </summary>
        bool _navigationManager_PageChanging()
        {
            bool canChange = CanChangeStep();

            if (canChange)
                StepChanging();

            return canChange;
        }

        /// <summary>
        /// Moves to the selected index with a busy indicator; finally clears it even when the step
        /// change throws.
        /// </summary>
        void _navigationManager_SelectedIndexChanged(int currentIndex)
        {
            try
            {
                SetBusy(true);

                ChangeStepByIndex(currentIndex);
            }
            finally
            {
                SetBusy(false);
            }
        }
        #endregion

        #region Step Manager
        /// <summary>
        /// _stepManager_ErrorCollected is needed to track an exception and send it to the GUIMaster
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="exception"></param>
        void _stepManager_ErrorCollected(object sender, Exception exception)
        {
            CollectException(sender, exception);
        }

        /// <summary>
        /// _stepManager_StepChanged is needed to notify the master that a step was changed and send the new step details
        /// </summary>
        /// <param name="newStepIndex"></param>
        /// <param name="newStepId"></param>
        /// <param name="oldStepIndex"></param>
        /// <param name="oldStepId"></param>
        void _stepManager_StepChanged(int newStepIndex, int newStepId, int? oldStepIndex, int? oldStepId)
        {
            // Old index and id are nullable and passed unchanged, so the host may receive null for
            // them.
            object ret;
            RaiseGMCEvent(GMCKey, "StepChanged",
                new Dictionary<string, object>() { { "NewStepId", newStepId }, { "NewStepIndex", newStepIndex }, { "OldStepId", oldStepId }, { "OldStepIndex", oldStepIndex } },
                out ret);
        }
        #endregion
        #region ControlManager
        /// <summary>
        /// _controlManager_SdcClosed is needed to hide the sdc ang notify this event to the master
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _controlManager_SdcClosed(object sender, EventArgs e)
        {
            // The control is hidden before the host is told.
            this._controlManager.Hide();
            object ret;
            RaiseGMCEvent(GMCKey, "sdcClosed", new Dictionary<string, object>() { { "sender", sender }, { "e", e } }, out ret);

        }

        /// <summary>
        /// _controlManager_SdcMinimized is needed to hide the sdc ang notify this event to the master
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _controlManager_SdcMinimized(object sender, EventArgs e)
        {
            this._controlManager.Hide();
            object ret;
            RaiseGMCEvent(GMCKey, "sdcMinimized", new Dictionary<string, object>() { { "sender", sender }, { "e", e } }, out ret);
        }

        /// <summary>
        /// _controlManager_ControlWidthChanged handles the event that a SDC needs an update
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _controlManager_ControlWidthChanged(object sender, EventArgs e)
        {
            // Reformats every splitter column of the current step after a width change.
            List<SplitterColumn> sp = _stepManager.CurrentStep.Layout.GetSplitterColumns();

            foreach (SplitterColumn splitterCol in sp)
            {
                this._controlManager.FormatSplitContainer(splitterCol);
            }
        }
        #endregion


        /// <summary>
        /// Dispose is needed to destroy/unassign all SDCManager
        /// </summary>
        private void Dispose()
        {
            // Releases the managers in order: navigation, control, step, component. Each one's
            // handlers are removed before it is disposed and the field nulled, so a second call
            // does nothing. Afterwards Sdc returns null and methods without null checks throw.
            if (_navigationManager != null)
            {
                UnassignEventHandlerToNavigationManager();
                _navigationManager.Dispose();
                _navigationManager = null;
            }

            if (_controlManager != null)
            {
                UnassignEventHandlerToControlManager();
                _controlManager.Dispose();
                _controlManager = null;
            }

            if (_stepManager != null)
            {
                UnassignEventHandlerToStepManager();
                _stepManager.Dispose();
                _stepManager = null;
            }

            if (_componentManager != null)
            {
                UnassignEventHandlerToComponentManager();
                _componentManager.Dispose();
                _componentManager = null;
            }
        }


        /// <summary>
        /// No-op when the control manager is gone.
        /// </summary>
        private void SetBusy(bool busy)
        {
            if (_controlManager != null)
                _controlManager.SetBusy(busy);
        }

        #endregion

        #endregion
        #endregion --- Private Methods ---

        #region --- MEMBERS & Events ---

        #region --- Events ---

        /// <summary>
        /// Represent the event that is raised when SDC is closed
        /// </summary>
        public event System.EventHandler SdcClosed;

        /// <summary>
        /// Represent the event that is raised when SDC is minimized
        /// </summary>
        public event EventHandler SdcMinimized;
        public event EventHandler ProjectResxModified;

        public event CreateLocalizerEventHandler CreateLocalizer;
        public event AskManageLocalizerEventHandler AskManageLocalizer;
        public event AskIsLocalizerMonoLangEventHandler AskIsLocalizerMonoLang;
        public event GetPossibleLangsForDeviceEventHandler GetPossibleLangsForDevice;
        public event GetCurrentDeviceLangCodeEventHandler GetCurrentDeviceLangCode;
        public event GetCurrentDeviceDefaultLangPackCodeEventHandler GetCurrentDeviceDefaultLangPackCode;
        public event SetCurrentDeviceLangCodeEventHandler SetCurrentDeviceLangCode;
        public event ChangeLocalizationEventHandler ChangeLocalization;
        public event IsCurrentDeviceSettedEventHandler IsCurrentDeviceSetted;
        public event GetPackagesByLangEventHandler GetPackagesByLang;
        public event GetManageLocalizationEventHandler GetManageLocalization;
        public event GetLangPackIdEventHandler GetLangPackId;
        public event GetLangPackGLEventHandler GetLangPackGL;

        /// <summary>
        /// Handler signatures for the localization events declared above.
        /// </summary>
        public delegate void CreateLocalizerEventHandler();
        public delegate bool AskManageLocalizerEventHandler();
        public delegate bool AskIsLocalizerMonoLangEventHandler();
        public delegate List<LocalizerDatabaseManager.LanguageProperties> GetPossibleLangsForDeviceEventHandler();
        public delegate string GetCurrentDeviceLangCodeEventHandler();
        public delegate int? GetCurrentDeviceDefaultLangPackCodeEventHandler(string langCode);
        public delegate void SetCurrentDeviceLangCodeEventHandler(string langCode);
        public delegate void ChangeLocalizationEventHandler(string langCode, int langPackId);
        public delegate bool IsCurrentDeviceSettedEventHandler();
        public delegate List<DatabaseManager.Package> GetPackagesByLangEventHandler(string langCode);
        public delegate bool GetManageLocalizationEventHandler();
        public delegate int GetLangPackIdEventHandler(int packGL);
        public delegate int GetLangPackGLEventHandler(int packId);

        #endregion --- Events ---

        #region --- Controls ---

        #endregion --- Controls ---

        /// <summary>
        /// The four managers below are created in the constructor or layout and set to null by
        /// Dispose.
        /// </summary>
        StepManager _stepManager;
        SDCComponentManager _componentManager;
        SDCControlManager _controlManager;
        /// <summary>
        /// Null in single-step style and after Dispose; every navigation helper checks for this.
        /// </summary>
        NavigationManager _navigationManager;
        private readonly string _xmlSDCPath;

        // è per tutte le proprietà di tutti i SDCComponent
        private Hashtable _htLeafDescription;
        /// <summary>
        /// Values below are fixed at construction and passed to each component by
        /// CreateSDCConstructorParameters or GetCustomPropertyValue.
        /// </summary>
        private readonly string _langCode;
        private readonly bool _textId;
        private readonly int _logLevel;
        private readonly string _brand;

        private readonly string _applicationName;
        private readonly string _basePath;
        private readonly string _mhzPath;
        private readonly string _tmpMhzPath;
        private readonly string _workingFolder;
        /// <summary>
        /// Shared by SetProjectXml, which seeds used ids, and RidRequired, which draws new ones.
        /// </summary>
        private readonly IDGenerator _ridGenerator = new IDGenerator();

        private readonly Logger _myLogger;

        #endregion --- MEMBERS & Events ---
    }
}
