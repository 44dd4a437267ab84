/*
 * Keeps the component descriptors parsed from the sdc/components/component XML nodes, loads their
 * assemblies through one ReflectionHelper, and tracks the SDCComponent instances registered
 * through Add. LoadAssembly registers a descriptor's assembly with the helper under the descriptor
 * name, and TryLoadComponent asks that same helper to build an instance by name and namespace.
 * Registered instances are held twice: in a flat list, and grouped by StepId in a dictionary whose
 * lists share the same objects. Most queries filter these by step and by implemented interface to
 * drive validity lookups, leaf descriptions and data copying between linked components. Events
 * from registered components are relayed through SDCEventRaised, and Dispose unsubscribes and
 * disposes every registered component.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Windows.Forms;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Reflection;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon.Reflection;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Utility;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;

namespace CalraVia.SDC.Manager
{
    class SDCComponentManager : ComponentManager
    {
        /// <summary>
        /// Relative XPath, given both to the base constructor and to the local SelectNodes call; it
        /// matches component elements under the root sdc element's components child.
        /// </summary>
        private const string _componentNodesXPath = @"sdc/components/component";

        /// <summary>
        /// Maps a registered component's Id to the type string passed to Add; filled only by Add.
        /// </summary>
        private Dictionary<int, string> _dictComponentIdComponentType;
        private List<SDCComponent> _componentList;
        /// <summary>
        /// Groups the same instances held in _componentList by their StepId; a key's list is
        /// created when the first component of that step is added.
        /// </summary>
        private Dictionary<int, List<SDCComponent>> _dictStepIdSdcComponents;

        private readonly ReflectionHelper _assembliesHelper;
        /// <summary>
        /// Descriptors parsed in the constructor; GetComponentByName searches them, so a name must
        /// appear here before LoadAssembly can load it.
        /// </summary>
        private readonly List<CalraVia.GUIMasterCommon.Reflection.Component> _componentsToBeLoaded;

        internal SDCComponentManager(XmlDocument doc) : base(doc, _componentNodesXPath)
        {
            this._dictComponentIdComponentType = new Dictionary<int, string>();
            this._componentList = new List<SDCComponent>();
            this._componentsToBeLoaded = new List<GUIMasterCommon.Reflection.Component>();
            this._assembliesHelper = new ReflectionHelper();
            this._dictStepIdSdcComponents = new Dictionary<int, List<SDCComponent>>();

            XmlNodeList xmlNodeComponents = doc.SelectNodes(_componentNodesXPath);
            // With no matching nodes the descriptor list stays empty, and every later LoadAssembly
            // call fails with the not-defined error.
            if (xmlNodeComponents == null || xmlNodeComponents.Count == 0)
                return;

            foreach (XmlNode xmlNodeComponent in xmlNodeComponents)
            {
                GUIMasterCommon.Reflection.Component component = GUIMasterCommon.Reflection.Component.ParseComponent(xmlNodeComponent);
                this._componentsToBeLoaded.Add(component);
            }
        }

        internal Boolean LoadAssembly(String name)
        {
            try
            {
                Component component;
                // An unknown name becomes a BTException, which the outer catch rethrows unchanged.
                if (!this.GetComponentByName(name, out component))
                    throw new BTException(string.Format(Localize.GetString("err.ComponentNotDefined"), name));

                String appPath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
                // The descriptor path is resolved against the executable's directory; Path.Combine
                // returns component.Path itself when it is already rooted.
                String fullPath = System.IO.Path.Combine(appPath, component.Path);
                try
                {
                    this.LoadAssembly(component, fullPath);
                }
                catch (Exception ex)
                {
                    if (ex is BTException)
                    {
                        BTException btEx = (ex as BTException);
                        // A BTException with error code 2 is reported as a missing file, naming
                        // both the component and the full path that was tried.
                        if (btEx.ErrorCode == 2)
                            throw new BTException(string.Format(Localize.GetString("err.FileNotFound"), name, fullPath));
                    }

                    throw ex;
                }

                // The method either returns true or throws, so callers never see false.
                return true;

            }
            catch (Exception exc)
            {
                // BTExceptions pass through with their message; any other exception type is
                // replaced by the generic unable-to-load message, which drops the original
                // exception.
                if (exc is BTException)
                    throw exc;
                else
                    throw new CalraVia.Core.Exceptions.BTException(String.Format(Localize.GetString("err.UnableLoadComponent"), name));
            }
        }    

        private void LoadAssembly(Component component, String fullPath)
        {
            this._assembliesHelper.AddAssembly(fullPath, component.Name);
        }

        internal bool TryLoadComponent(Component component, Object[] constructorParameters, out Object obj, out Exception exception)
        {
            // Success, the created object and any failure all come from the helper; the
            // descriptor's XmlIsolated flag is passed along with the constructor arguments.
            bool ret = this._assembliesHelper.LoadComponent(component.Name, component.NameSpace, constructorParameters, out obj, out exception, component.XmlIsolated);
            return ret;
        }

        public bool GetComponentByName(string name, out Component component)
        {
            component = null;
            // Returns the first descriptor whose Name equals name by case-sensitive ordinal
            // comparison.
            Component element = this._componentsToBeLoaded.Find(delegate(Component c) { return c.Name.Equals(name); });
            if (element != null)
            {
                component = element;
                return true;
            }
            return false;
        }

        internal string GetComponentTypeById(int id)
        {
            // Returns null for an unregistered id instead of raising KeyNotFoundException.
            if (!this._dictComponentIdComponentType.ContainsKey(id))
                return null;

            return this._dictComponentIdComponentType[id];
        }

        /// <summary>
        /// Registers an instance in the list, the step dictionary, the event relay and the type
        /// map, in that order; Dictionary.Add throws ArgumentException on a repeated Id at the last
        /// step.
        /// </summary>
        internal void Add(SDCComponent sdcComponent, string componentType)
        {
            this._componentList.Add(sdcComponent);
            this.AddSdcComponentToStepDictionary(sdcComponent);
            sdcComponent.SdcEvent += new SDCEventHandler(sdcComponent_SdcEvent);
            this._dictComponentIdComponentType.Add(sdcComponent.Id, componentType);
        }

        private void AddSdcComponentToStepDictionary(SDCComponent sdcComponent)
        {
            int sdcComponentStepId = sdcComponent.StepId;

            if (this._dictStepIdSdcComponents.ContainsKey(sdcComponentStepId))
            {
                this._dictStepIdSdcComponents[sdcComponentStepId].Add(sdcComponent);
                return;
            }

            // Example: adding ids 10 then 11, both on step 3, gives the entry 3 -> [10, 11].
            this._dictStepIdSdcComponents.Add(sdcComponentStepId, new List<SDCComponent> {sdcComponent});
        }

        /// <summary>
        /// Relays a component's event to this manager's subscribers; with several subscribers the
        /// multicast call returns the last one's result, and with none it returns null.
        /// </summary>
        private Object sdcComponent_SdcEvent(string idEvent, int idPublisher, Dictionary<string, object> parameters)
        {
            if (this.SDCEventRaised != null)
                return this.SDCEventRaised(idEvent, idPublisher, parameters);

            return null;
        }

        internal event SDCEventHandler SDCEventRaised;

        internal List<SDCComponent> GetAllSDCComponents()
        {
            // Returns the live internal list, so changes made by the caller change the manager's
            // state; after Dispose it returns null.
            return this._componentList;
        }

        internal List<int> GetSDCComponentsId()
        {
            // The null check lets this return an empty list even after Dispose.
            if (this._componentList == null || this._componentList.Count == 0)
                return new List<int>();

            IEnumerable<int> sdcComponentIds = _componentList.Select(cmp => cmp.Id);
            return sdcComponentIds.ToList();
        }

        internal SDCComponent GetComponent(int id)
        {
            // Example: id 7 shared by two registered components raises the duplicate error, while
            // an unregistered id raises the does-not-exist error.
            List<SDCComponent> list = this.GetComponents(new List<int>() { id });
            if (list.Count == 1)
                return list[0];
            if (list.Count > 1)
                throw new BTException(string.Format("Duplicated id of SDCComponent '{0}'", id));
            throw new BTException(string.Format("The SDCComponent with id '{0}' does not exists", id));
        }

        internal List<SDCComponent> GetComponents(List<int> ids)
        {
            // List.Contains is a linear scan, so the cost grows with the registered count times
            // the number of ids.
            IEnumerable<SDCComponent> foundComponents = this._componentList.Where(component => ids.Contains(component.Id));
            return foundComponents.ToList();
        }

        internal List<SDCComponent> GetAllSDCComponentsByStep(int stepId)
        {
            if (!StepContainsSdcComponents(stepId))
                return new List<SDCComponent>();

            // Returns the live per-step list, not a copy.
            return this._dictStepIdSdcComponents[stepId];
        }

        internal List<SDCComponent> GetAllSDCComponentsExceptStep(int stepId)
        {
            List<SDCComponent> sdcs = new List<SDCComponent>();
            // Results come grouped by step in dictionary enumeration order, not in overall
            // registration order.
            foreach (KeyValuePair<int, List<SDCComponent>> kvp in this._dictStepIdSdcComponents)
            {
                if (kvp.Key != stepId)
                    sdcs.AddRange(kvp.Value);
            }

            return sdcs;
        }

        internal List<T> GetTSdcComponentsByStep<T>(int stepId) where T : class
        {
            if (!StepContainsSdcComponents(stepId))
                return new List<T>();

            // The class constraint lets the as cast work for interfaces as well as classes; the
            // step's order is kept.
            IEnumerable<T> requestedTypeSdcs = this._dictStepIdSdcComponents[stepId].Where(sdcCmp => sdcCmp is T)
                                                                                    .Select(sdcCmp => sdcCmp as T);
            return requestedTypeSdcs.ToList();
        }

        internal List<T> GetTSdcComponents<T>() where T : class
        {
            IEnumerable<T> requestedTypeSdcs = this._componentList.Where(sdcCmp => sdcCmp is T)
                                                                  .Select(sdcCmp => sdcCmp as T);
            return requestedTypeSdcs.ToList();
        }

        internal IEnumerable<IFilterable> GetFilterableSdcComponents()
        {
            // The IsFilterable test runs lazily when the result is enumerated, over a list
            // snapshot taken at call time.
            return GetTSdcComponents<IFilterable>().Where(f => f.IsFilterable());
        }

        internal List<T> GetTSdcComponentsOfOtherSteps<T>(int stepId) where T : class
        {
            List<T> requestedTypeSdcs = new List<T>();
            foreach (KeyValuePair<int, List<SDCComponent>> kpv in this._dictStepIdSdcComponents)
            {
                if (stepId == kpv.Key)
                    continue;

                foreach (SDCComponent sdcComponent in kpv.Value)
                {
                    if (sdcComponent is T)
                        requestedTypeSdcs.Add(sdcComponent as T);
                }
            }

            return requestedTypeSdcs;
        }

        private bool StepContainsSdcComponents(int stepId)
        {
            // A step key whose list is empty counts the same as a missing key.
            return (this._dictStepIdSdcComponents.ContainsKey(stepId) && this._dictStepIdSdcComponents[stepId].Count > 0);
        }

        internal bool DoesStepManageValidityItem(int stepId, ValidityItem vItem, out object obj, out SDCComponent comp)
        {
            comp = null;
            obj = null;

            // Components implementing IManageProject come before IValidable ones, and one
            // implementing both is asked twice.
            List<SDCComponent> stepValidableSdcComponents = GetValidableSdcComponentsByStep(stepId);
            foreach (SDCComponent sdcComponent in stepValidableSdcComponents)
            {
                // The first component that reports managing the item wins; obj is shared by ref
                // across all the calls.
                if (sdcComponent.CallDoesManageValidityItem(vItem, ref obj))
                {
                    comp = sdcComponent;
                    return true;
                }
            }
            return false;
        }

        internal bool GetStepThatManageValdityItem(ValidityItem vItem, out int stepId, out object nodeId, out SDCComponent mgr)
        {
            nodeId = null;
            stepId = -1;
            mgr = null;

            // Each registered component's step is tested in turn, so a step holding three
            // components can be searched up to three times before the next step is tried.
            foreach (SDCComponent sdcComponent in this._componentList)
            {
                if (DoesStepManageValidityItem(sdcComponent.StepId, vItem, out nodeId, out mgr))
                {
                    // The step comes from the matching component, not from the loop's component.
                    stepId = mgr.StepId;
                    return true;
                }
            }
            return false;
        }

        internal void DoDataExchange(int stepId)
        {
            List<ILinkable> linkables = this.GetTSdcComponentsByStep<ILinkable>(stepId);
            if (linkables == null || linkables.Count == 0)
                return;

            linkables.ForEach
            (
                linkable =>
                {
                   // A linkable with no linked id is skipped; otherwise its data is pushed into
                   // the linked component, which may belong to another step.
                   if(linkable.GetLinkedComponentId() != null)
                    {
                        Int32 linkedComponentId = linkable.GetLinkedComponentId().Value;
                        // GetComponent throws BTException when the linked id is unregistered or
                        // duplicated, which stops the remaining exchanges.
                        SDCComponent linkedComponent = GetComponent(linkedComponentId);
                        if (linkedComponent is ILinkable)
                        {
                            ILinkable linkedLinkable = linkedComponent as ILinkable;
                            linkedLinkable.SetData(linkable.GetData());
                        }
                   }
                }
          );
        }

        internal Hashtable GetLeafDescriptionsByStep(int stepId)
        {
            Hashtable leafDescriptionCollection = new Hashtable();
            List<SDCComponent> sdcComponents = GetValidableSdcComponentsByStep(stepId);

            foreach (SDCComponent sdcComponent in sdcComponents)
            {
                // The merged table is reassigned after each component, so every step's validable
                // component contributes in order.
                leafDescriptionCollection = SDCUtility.MergeLeafDescriptionHashtable(leafDescriptionCollection, sdcComponent.CallGetLeafDescription());
            }
            return leafDescriptionCollection;
        }

        public override void Dispose()
        {
            // The lookup tables are cleared before the components are disposed; afterwards most
            // queries dereference null fields.
            if (this._dictComponentIdComponentType != null)
            {
                this._dictComponentIdComponentType.Clear();
                this._dictComponentIdComponentType = null;
            }

            if (this._dictStepIdSdcComponents != null)
            {
                this._dictStepIdSdcComponents.Clear();
                this._dictStepIdSdcComponents = null;
            }

            if (this._componentList != null)
            {
                this._componentList.ForEach
                    (
                       sdcComponent =>
                        {
                            // A new delegate for the same target and method compares equal, so
                            // this removes the subscription made in Add.
                            sdcComponent.SdcEvent -= new SDCEventHandler(this.sdcComponent_SdcEvent);
                            sdcComponent.Dispose();
                        }
                     );
                this._componentList.Clear();
                this._componentList = null;
            }
        }

        internal List<SDCComponent> GetValidableSdcComponents()
        {
            // Covers every step; a component implementing both interfaces is listed twice.
            List<SDCComponent> validableComponentsByStep = new List<SDCComponent>();
            List<IManageProject> imanageProject = this.GetTSdcComponents<IManageProject>();
            List<IValidable> ivalidable = this.GetTSdcComponents<IValidable>();
            validableComponentsByStep.AddRange(GetSDCComponentsList(imanageProject));
            validableComponentsByStep.AddRange(GetSDCComponentsList(ivalidable));
            return validableComponentsByStep;
        }

        private List<SDCComponent> GetValidableSdcComponentsByStep(int stepId)
        {
            List<SDCComponent> validableComponentsByStep = new List<SDCComponent>();

            List<IManageProject> imanageProject = this.GetTSdcComponentsByStep<IManageProject>(stepId);
            List<IValidable> ivalidable = this.GetTSdcComponentsByStep<IValidable>(stepId);
            validableComponentsByStep.AddRange(GetSDCComponentsList(imanageProject));
            validableComponentsByStep.AddRange(GetSDCComponentsList(ivalidable));

            return validableComponentsByStep;
        }

        /// <summary>
        /// Casts interface-typed results back to SDCComponent, dropping items that are not
        /// SDCComponent.
        /// </summary>
        private static List<SDCComponent> GetSDCComponentsList<T>(List<T> list) 
        {
            List<SDCComponent> SDClist = new List<SDCComponent>();
            foreach (T item in list)
            {
                if (item is SDCComponent)
                    SDClist.Add(item as SDCComponent);
            }
            return SDClist;
        }

        internal List<SDCComponent> GetManageProjectSdcComponents()
        {
            // Components implementing both IManageProject and IManageProjectXml appear twice in
            // the result.
            List<SDCComponent> manageProjectSdcComponents = new List<SDCComponent>();
            List<IManageProject> imanageProject = this.GetTSdcComponents<IManageProject>();
            List<IManageProjectXml> ixmlManageProject = this.GetTSdcComponents<IManageProjectXml>();
            manageProjectSdcComponents.AddRange(GetSDCComponentsList(imanageProject));
            manageProjectSdcComponents.AddRange(GetSDCComponentsList(ixmlManageProject));
            return manageProjectSdcComponents;
        }
    }
}
