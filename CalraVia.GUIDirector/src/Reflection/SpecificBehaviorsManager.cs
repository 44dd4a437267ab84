/*
 * Loads pluggable behavior components described by XML "component" nodes and relays calls and
 * events between them and the rest of the application. SpecificBehaviorComponentDefinition turns
 * each node into an assembly path and a type name. The manager is a lazily created singleton: it
 * loads each assembly, creates the named type and keeps the instances that are SpecificBehavior,
 * in XML order. Callers run Init first, which hooks events, initializes every behavior and sends
 * login parameters. After that, named calls go through IncomingCallHandler, either to every
 * behavior or, for firmware update, download and upload, to the single loaded one only.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.SpecificBehaviorManager;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;

namespace CalraVia.GUIDirector.Reflection
{
    internal class SpecificBehaviorComponentDefinition
    {
        private const string _nameAttribute = "name";
        private const string _confFileAttribute = "confFile";

        private const string _pathSubLeaf = "path";
        private const string _namespaceSubLeaf = "namespace";

        internal string Name { get; set; }
        internal string Path { get; set; }
        internal string NameSpace { get; set; }
        /// <summary>
        /// Fully qualified type name passed to Assembly.CreateInstance; for example, namespace
        /// "A.B" and name "C" give "A.B.C".
        /// </summary>
        internal string ObjectName { get { return string.Format("{0}.{1}", NameSpace, Name); } }
        internal string ConfFile { get; set; }

        /// <summary>
        /// Reads the required "name" attribute, the optional "confFile" attribute and the inner
        /// text of the required "namespace" and "path" child elements. A missing required item
        /// causes a null dereference, which the catch turns into a BTException with a generic
        /// message, so the caller learns only that the node failed, not why.
        /// </summary>
        internal static SpecificBehaviorComponentDefinition ParseComponent(XmlNode node)
        {
            try
            {
                // Stays null when the attribute is absent, and the manager then sets no
                // configuration path on the behavior.
                string confFile = null;
                XmlAttribute confFileAttr = node.Attributes[_confFileAttribute];
                if (confFileAttr != null)
                {
                    confFile = confFileAttr.Value;
                }


                return new SpecificBehaviorComponentDefinition()
                {
                    Name = node.Attributes[_nameAttribute].Value,
                    NameSpace = node.SelectSingleNode(_namespaceSubLeaf).InnerText,
                    Path = node.SelectSingleNode(_pathSubLeaf).InnerText,
                    ConfFile = confFile,
                };
            }
            catch
            {
                throw new BTException("Unable parsing specific behavior component definition");
            }
        }
    }

    internal class SpecificBehaviorsManager
    {
        /// <summary>
        /// Guards creation only; GetInstance and ReleaseInstance touch _instance without taking the
        /// lock.
        /// </summary>
        private static readonly object _lockObj = new object();
        private static SpecificBehaviorsManager _instance;

        /// <summary>
        /// Created in the constructor and never null afterwards, even for a null XML node, so every
        /// loop over it runs safely over an empty list.
        /// </summary>
        private List<SpecificBehavior> _specBehaviors;
        internal event SpecificBehaviorEventHandler SpecificBehaviorEvent;

        /// <summary>
        /// Builds the manager on the first call only; later calls return the existing instance and
        /// ignore the node and folder they pass.
        /// </summary>
        internal static SpecificBehaviorsManager CreateInstance(XmlNode node, string appDataFolder)
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new SpecificBehaviorsManager(node, appDataFolder));
            }
        }

        /// <summary>
        /// Returns null before CreateInstance or after ReleaseInstance.
        /// </summary>
        internal static SpecificBehaviorsManager GetInstance()
        {
            return _instance;
        }

        /// <summary>
        /// Only drops the reference, so the next CreateInstance parses the XML again and loads a
        /// fresh set of behaviors.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }


        internal SpecificBehavior GetFirstSpecificBehavior()
        {
            if (_specBehaviors == null || _specBehaviors.Count < 1) return null;
            else return _specBehaviors[0];
        }

        private SpecificBehaviorsManager(XmlNode node, string appDataFolder)
        {
            ParseSpecificBehaviors(node, appDataFolder);
        }

        /// <summary>
        /// Handlers are hooked before each behavior's Init, so events raised during initialization
        /// already reach this manager's subscribers. Login parameters go out only after every
        /// behavior is initialized. A second call would add the handler to each behavior again.
        /// </summary>
        internal void Init()
        {
            AssignEventHandler();

            InitAllSpecificBehaviors();

            SetLoginParameters();
        }

        /// <summary>
        /// Sends the same Login and InitLibrary values as Init, but under the
        /// "SetReloadLoginParameters" key.
        /// </summary>
        internal void ChangeLoginUser()
        {
            SetandReloadLoginParameters();
        }

        private void AssignEventHandler()
        {
            foreach (SpecificBehavior sb in _specBehaviors)
            {
                sb.SpecificBehaviorEvent += sb_SpecificBehaviorEvent;
            }
        }

        private void UnassignEventHandler()
        {
            foreach (SpecificBehavior sb in _specBehaviors)
            {
                sb.SpecificBehaviorEvent -= sb_SpecificBehaviorEvent;
            }
        }

        /// <summary>
        /// Forwards a behavior's event to this manager's subscribers. returnValue is null when
        /// nobody has subscribed; with several subscribers, the behavior receives the out value
        /// left by the last one invoked.
        /// </summary>
        private void sb_SpecificBehaviorEvent(SpecificBehavior specBehavior, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;

            if (this.SpecificBehaviorEvent != null)
            {
                this.SpecificBehaviorEvent(specBehavior, eventKey, parameters, out returnValue);
            }
        }

        /// <summary>
        /// The call result and return value from each behavior are ignored.
        /// </summary>
        private void SetLoginParameters()
        {
            foreach (SpecificBehavior sb in _specBehaviors)
            {
                object returnval = null;

                sb.IncomingCallHandler("SetLoginParameters", new Dictionary<string, object>() 
                { 
                    {"Login", AppAttributes.Login}, 
                    {"InitLibrary", AppAttributes.InitLibrary} 
                }, out returnval);
            }
        }

        private void SetandReloadLoginParameters()
        {
            foreach (SpecificBehavior sb in _specBehaviors)
            {
                object returnval = null;

                sb.IncomingCallHandler("SetReloadLoginParameters", new Dictionary<string, object>() 
                { 
                    {"Login", AppAttributes.Login}, 
                    {"InitLibrary", AppAttributes.InitLibrary} 
                }, out returnval);
            }
        }

        /// <summary>
        /// Runs only when exactly one behavior is loaded; with zero or several it returns false
        /// without calling any. It returns true only when the call reports Success and the out
        /// value is a boxed bool true, so the string "true" gives false.
        /// </summary>
        internal bool CustomFwUpdate()
        {
            if (_specBehaviors == null || _specBehaviors.Count != 1)
            {
                return false;
            }

            object returnVal;

            Dictionary<string, object> pars = new Dictionary<string, object>();

            pars.Add("AppDataFolder", AppFolderManager.AppDataFolder);
            pars.Add("MyDocumentsFolder", AppFolderManager.MyDocumentsFolder);
            pars.Add("Brand", AppAttributes.Brand);
            pars.Add("Language", AppAttributes.Language);
            pars.Add("Logger", LogManager.MyLogger);
            pars.Add("id_hwmanagedparam", AppAttributes.ID_HWs);

            // Added only when the first device's protocol information is Modbus.
            if (AppAttributes.FirstDeviceAttributes.ProtocolInformations is ModbusProtocolInfos)
            {
                pars.Add("ConfFilePath", (AppAttributes.FirstDeviceAttributes.ProtocolInformations as ModbusProtocolInfos).ConfFilePath);
            }

            // Added only when a current device with channel info exists, so the behavior must cope
            // without this key.
            if (ProtocolManagerContext.CurrentDeviceInfo != null && ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo != null)
            {
                int comPortNum = ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.ComPortNum;
                pars.Add("ComPortNumber", comPortNum);
            }

            SpecificCallResult specificCallResult = _specBehaviors[0].IncomingCallHandler("UpdateFirmwareWorkingMode", pars, out returnVal);

            if (specificCallResult != SpecificCallResult.Success)
            {
                return false;
            }

            if (!(returnVal is bool))
            {
                return false;
            }

            return (bool)returnVal;
        }

        /// <summary>
        /// Follows the same single-behavior rule and result check as CustomFwUpdate, but passes a
        /// null parameter dictionary.
        /// </summary>
        internal bool CustomDownload()
        {
            if (_specBehaviors == null || _specBehaviors.Count != 1)
            {
                return false;
            }

            object returnVal;

            SpecificCallResult specificCallResult = _specBehaviors[0].IncomingCallHandler("Download", null, out returnVal);

            if (specificCallResult != SpecificCallResult.Success)
            {
                return false;
            }

            if (!(returnVal is bool))
            {
                return false;
            }

            return (bool)returnVal;
        }

        /// <summary>
        /// Follows the same rules as CustomDownload, using the "Upload" key.
        /// </summary>
        internal bool CustomUpload()
        {
            if (_specBehaviors == null || _specBehaviors.Count != 1)
            {
                return false;
            }

            object returnVal;

            SpecificCallResult specificCallResult = _specBehaviors[0].IncomingCallHandler("Upload", null, out returnVal);

            if (specificCallResult != SpecificCallResult.Success)
            {
                return false;
            }

            if (!(returnVal is bool))
            {
                return false;
            }

            return (bool)returnVal;
        }

        private void InitAllSpecificBehaviors()
        {
            foreach (SpecificBehavior sb in _specBehaviors)
            {
                sb.Init();
            }
        }

        /// <summary>
        /// Resolves each component path against the folder of the running assembly; an absolute
        /// path in the node is used as is, per Path.Combine. Instances that are not
        /// SpecificBehavior, including null when the type is not found, are dropped without a log
        /// entry. Any exception from parsing, loading or construction is logged with the node's
        /// XML, and only that component is skipped.
        /// </summary>
        private void ParseSpecificBehaviors(XmlNode node, string appDataFolder)
        {
            if (_specBehaviors == null) _specBehaviors = new List<SpecificBehavior>();
            if (node == null) return;

            XmlNodeList nodeList = node.SelectNodes("component");

            foreach (XmlNode specBehaviorNode in nodeList)
            {
                try
                {
                    SpecificBehaviorComponentDefinition comp = SpecificBehaviorComponentDefinition.ParseComponent(specBehaviorNode);

                    if (comp == null)
                        continue;

                    string appPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    string path = Path.Combine(appPath, comp.Path);

                    Assembly asm = Assembly.LoadFrom(path);

                    if (asm == null)
                        continue;

                    object compInstance = asm.CreateInstance(comp.ObjectName);

                    if (compInstance is SpecificBehavior)
                    {
                        SpecificBehavior sb = compInstance as SpecificBehavior;

                        //this code avoid to provide specific behavior with system information (app folder),
                        //if not needed
                        if(!string.IsNullOrEmpty(appDataFolder) && !string.IsNullOrEmpty(comp.ConfFile))
                        {
                            sb.ConfFileFullPath = Path.Combine(appDataFolder, comp.ConfFile);
                        }

                        // XML order decides which behavior is first and whose value
                        // CallMethodOnEverySpecificBehavior returns.
                        _specBehaviors.Add(sb);
                    }
                }
                catch
                {
                    LogHelper.Log("Unable initialize specific behavior: " + specBehaviorNode.OuterXml);
                }
            }
        }

        /// <summary>
        /// Returns the value produced by the last behavior in the list, or null when none is
        /// loaded.
        /// </summary>
        internal object GetDataForControl(object renderingMode)
        {
            return CallMethodOnEverySpecificBehavior("GetDataForControl", new Dictionary<string, object>() {{"RenderingMode", renderingMode}});
        }

        internal void ErrorDataCycleEventRaised()
        {
            CallMethodOnEverySpecificBehavior("ErrorDataCycle");
        }

        /// <summary>
        /// Wraps the exception under the "Exception" key; ExceptionRaised differs only in the
        /// method key.
        /// </summary>
        internal void ErrorInCurveRaised(BTException exception)
        {
            Dictionary<string, object> callPars = new Dictionary<string, object>();
            callPars.Add("Exception", exception);

            CallMethodOnEverySpecificBehavior("ErrorInCurve", callPars);
        }

        internal void ExceptionRaised(BTException exception)
        {
            Dictionary<string, object> callPars = new Dictionary<string, object>();
            callPars.Add("Exception", exception);

            CallMethodOnEverySpecificBehavior("ExceptionRaised", callPars);
        }

        private object CallMethodOnEverySpecificBehavior(string methodKey)
        {
            return CallMethodOnEverySpecificBehavior(methodKey, null);
        }

        /// <summary>
        /// Calls every behavior in list order with the same dictionary instance. returnval is
        /// overwritten each time, so only the last behavior's out value comes back, and call
        /// results are ignored; with no behaviors the method returns null.
        /// </summary>
        private object CallMethodOnEverySpecificBehavior(string methodKey, Dictionary<string, object> pars)
        {
            object returnval = null;

            foreach (SpecificBehavior sb in _specBehaviors)
            {
                sb.IncomingCallHandler(methodKey, pars, out returnval);
            }

            return returnval;
        }
    }
}
