/*
 * Builds an SDCManager without running its constructor. It fills the private fields that the
 * constructor would fill by reflection, then wires the step and component manager handlers and
 * records every GMC event the manager raises. Tests reach the manager's private members through
 * Get, Set, Call and CallUpToLayout.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Misc;
using CalraVia.GUIMasterComponent;
using CalraVia.SDC;
using CalraVia.SDC.Manager;

namespace SDC.Tests
{
    /// <summary>
    /// An SDCManager made as its constructor makes it, less the WPF control that Mono cannot create,
    /// with a host that records the GMC events it raises.
    /// </summary>
    class SdcTestHost
    {
        /// <summary>
        /// Covers both private and public instance members, so fields and methods are found
        /// whatever their access.
        /// </summary>
        const BindingFlags Members = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        /// <summary>
        /// The {0} in each path is filled with the test assembly location. Step 10 lays items 1 and
        /// 2 in a percentage column and a splitter, and sends NodeClicked from item 1 to items 2
        /// and 4. Step 20 holds item 3 under an XPath control on the project's mode. Step 30 holds
        /// item 4 in a fixed-width column and routes RemoveNode from item 2 to item 4.
        /// </summary>
        internal const string SdcXml = @"<sdc mode='dynamic'>
  <components>
    <component name='Tree'><path>{0}</path><namespace>SDC.Tests.TestComponent</namespace><properties><property>Brand</property></properties></component>
    <component name='Grid' xmlIsolated='true'><path>{0}</path><namespace>SDC.Tests.TestComponent</namespace></component>
  </components>
  <items><group><Tree id='1' leaf='/project/zones' linkedTo='2'/><Grid id='2' leaf='/project/names'/><Grid id='3' leaf='/project/extra' veto='true'/><Grid id='4' leaf='/project/outputs'/></group></items>
  <steps mode='wizard'>
    <step id='10'>
      <layout><column id='1' width='30%'/><splitter width='70%'><panel1 id='2' startWidth='40%' minSize='10px'/><panel2 id='3' startWidth='60%' minSize='20px'/></splitter></layout>
      <item id='1' column='1'/><item id='2' column='2'/>
      <events><event type='NodeClicked' publisherId='1' subscriberId='2:4'/></events>
    </step>
    <step id='20'><controls><control xpath=""//mode = 'advanced'""/></controls><item id='3'/></step>
    <step id='30'><layout><column id='0' width='200px'/></layout><item id='4'/><events><event type='RemoveNode' publisherId='2' subscriberId='4'/></events></step>
  </steps>
</sdc>";

        internal readonly SDCManager Manager;
        /// <summary>
        /// Holds pairs in raise order rather than a dictionary, so repeated event keys are all kept
        /// and tests can read the last one.
        /// </summary>
        internal readonly List<KeyValuePair<string, Dictionary<string, object>>> HostEvents = new List<KeyValuePair<string, Dictionary<string, object>>>();

        internal SdcTestHost()
        {
            XmlDocument sdc = new XmlDocument();
            sdc.LoadXml(string.Format(SdcXml, typeof(TestComponent).Assembly.Location));
            // GetUninitializedObject skips every constructor, so all fields start null or zero,
            // and each one the tested code reads must be set below.
            Manager = (SDCManager)FormatterServices.GetUninitializedObject(typeof(SDCManager));
            Manager.GMCKey = "sdc";
            Set("_applicationName", "test");
            Set("_langCode", "en");
            Set("_brand", "Brand");
            Set("_myLogger", new Logger());
            Set("_ridGenerator", new IDGenerator());
            Set("_stepManager", new StepManager(sdc));
            Set("_componentManager", new SDCComponentManager(sdc));
            // These run after both manager fields are set; on the uninitialized object those
            // fields are null until then.
            Call("AssignEventHandlerToStepManager");
            Call("AssignEventHandlerToComponentManager");
            // A lambda with an out parameter must spell out its parameter types. The handler
            // answers every event as assigned, with a null return value.
            Manager.GMCEvent += (string gmcKey, string eventKey, Dictionary<string, object> parameters, out object returnValue) =>
            {
                HostEvents.Add(new KeyValuePair<string, Dictionary<string, object>>(eventKey, parameters));
                returnValue = null;
                return EventAssignmentStatus.Assigned;
            };
        }

        internal StepManager Steps { get { return (StepManager)Get("_stepManager"); } }

        internal SDCComponentManager Components { get { return (SDCComponentManager)Get("_componentManager"); } }

        internal TestComponent Component(int id) { return (TestComponent)Components.GetComponent(id); }

        /// <summary>
        /// Calls the SDCManager method that IncomingCallHandler dispatches the key to (the handler
        /// itself names WPF controls, which Mono lacks).
        /// </summary>
        internal object Call(string method, params object[] args)
        {
            // Looks up the method by name alone, so an unknown name gives null and then a
            // NullReferenceException. Exceptions thrown inside the method come back wrapped in
            // TargetInvocationException.
            return typeof(SDCManager).GetMethod(method, Members).Invoke(Manager, args);
        }

        /// <summary>A call that ends in the WPF layout of the steps (SetSDCLayout, GoToCurrentStep): that part fails here on a WPF type.</summary>
        internal void CallUpToLayout(string method, params object[] args)
        {
            // Only a TargetInvocationException wrapping a TypeLoadException is swallowed; any
            // other failure still fails the test. Whatever the call did before reaching the WPF
            // type stays done.
            try
            {
                Call(method, args);
            }
            catch (TargetInvocationException e) when (e.InnerException is TypeLoadException)
            {
            }
        }

        object Get(string field) { return typeof(SDCManager).GetField(field, Members).GetValue(Manager); }

        void Set(string field, object value) { typeof(SDCManager).GetField(field, Members).SetValue(Manager, value); }
    }
}
