/*
 * Exercises the SDC step and component managers through SdcTestHost. One test parses SdcXml
 * straight into a StepManager. The rest build a host, run InitComponents up to the layout, and
 * hand it a project whose mode decides whether step 20 is enabled. They then check component
 * creation, step navigation and veto, event routing to components and host, error and leaf
 * collection, and validity item handling. Expected values are traced from the items and attributes
 * in SdcXml and from what TestComponent returns.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SDC.Manager;
using CalraVia.SDC.Model;
using CalraVia.SdcComponent.Interfaces;
using Xunit;

namespace SDC.Tests
{
    public class SdcTests
    {
        /// <summary>
        /// The mode node is what step 20's control XPath reads; the project has zone item 1 and
        /// name item 2 but no extra or outputs nodes.
        /// </summary>
        static XmlDocument Project(string mode)
        {
            XmlDocument project = new XmlDocument();
            project.LoadXml("<project><mode>" + mode + "</mode><zones><zone><item id='1'/></zone></zones><names><item id='2'/></names></project>");
            return project;
        }

        static SdcTestHost InitializedHost(string mode)
        {
            SdcTestHost host = new SdcTestHost();
            // InitComponents goes on into the WPF layout, which cannot load here, so the host
            // absorbs that failure; the project is set afterwards as a new project.
            host.CallUpToLayout("InitComponents");
            host.Manager.SetProjectXml(host, Project(mode), CalraVia.Core.CommonEnums.SetProjectXmlAction.NewProject, null);
            return host;
        }

        [Fact]
        public void ParsesStepsComponentsLayoutAndEvents()
        {
            XmlDocument sdc = new XmlDocument();
            sdc.LoadXml(SdcTestHost.SdcXml);
            StepManager steps = new StepManager(sdc);

            Assert.Equal(SDCStyle.Wizard, steps.Style);
            Assert.Equal(SDCMode.Dynamic, steps.SdcMode);
            Assert.Equal(new[] { 1, 2, 3, 4 }, steps.GetAllControls().Select(c => c.Id).OrderBy(id => id));
            Step first = steps.GetStep(10);
            Column column = first.Layout.GetColumnByPosition(0);
            // The value '30%' comes out as width 30 with a percentage type.
            Assert.Equal(new object[] { 1, 30, WidthType.Percentage }, new object[] { column.Id, column.Width, column.WType });
            SplitterColumn splitter = (SplitterColumn)first.Layout.GetColumnByPosition(1);
            // The splitter's 70%, panel ids 2 and 3, panel 1 start width 40% and panel 2 minimum
            // of 20px come out as plain numbers without their units.
            Assert.Equal(new[] { 70, 2, 3, 40, 20 }, new[] { splitter.Width, splitter.Panel1Id, splitter.Panel2Id, splitter.Panel1StartSize, splitter.Panel2MinSize });
            Assert.Equal(new List<int> { 2 }, first.GetSDCComponentIdsFromColumnId(2));
            // The subscriber list '2:4' yields ids 2 and 4.
            Assert.Equal(new List<int> { 2, 4 }, first.GetSubscribers(1, "NodeClicked"));
            Assert.Equal("Tree", first.GetComponentModelFromType("Tree").ControlType);
            Assert.Equal(WidthType.Fixed, steps.GetStep(30).Layout.GetColumnById(0).WType);
            // Step 20 has no layout, so its item, which has no column attribute, falls under
            // column id 0.
            Assert.Equal(new List<int> { 3 }, steps.GetStep(20).GetSDCComponentIdsFromColumnId(0));
            Assert.Single(steps.GetStep(20).Controls.GetControls);
        }

        [Fact]
        public void RefusesAnItemWithoutDefinition()
        {
            XmlDocument sdc = new XmlDocument();
            // Pointing step 30 at item 9, which the group does not define, makes the StepManager
            // constructor throw.
            sdc.LoadXml(SdcTestHost.SdcXml.Replace("<item id='4'/>", "<item id='9'/>"));

            BTException e = Assert.Throws<BTException>(() => new StepManager(sdc));
            Assert.Equal("err.sdcComponentDefinitionNotFound", e.Message);
        }

        [Fact]
        public void CreatesComponentsByReflectionAndHandsThemTheProject()
        {
            SdcTestHost host = InitializedHost("basic");

            TestComponent tree = host.Component(1);
            // Item 1 sits in step 10. Its Brand comes from the host's brand because the Tree
            // component lists Brand among its properties; only the Grid component is marked
            // xmlIsolated.
            Assert.Equal(new object[] { 10, "test", "en", "Brand", false }, new object[] { tree.StepId, tree.ApplicationName, tree.Language, tree.Brand, tree.XmlIsolated });
            Assert.Equal("/project/zones", tree.Configuration.Attributes["leaf"]);
            Assert.True(host.Component(2).XmlIsolated);
            Assert.Equal(new List<int> { 1, 2, 3, 4 }, host.Components.GetSDCComponentsId());
            foreach (int id in new[] { 1, 2, 3, 4 })
            {
                Assert.True(host.Component(id).Reset);
                Assert.Equal("basic", host.Component(id).Project.SelectSingleNode("//mode").InnerText);
                Assert.Equal(SetProjectXmlAction.NewProject, host.Component(id).Action);
            }
            // Component 1 is expected to have received exactly these two events, in this order, by
            // the end of initialization.
            Assert.Equal(new[] { "DisableGraphicUpd", "EnableGraphicUpd" }, host.Component(1).Received);
            Assert.Equal("3", tree.RaiseRidRequiredEvent());
        }

        [Fact]
        public void NavigatesTheEnabledStepsAndLetsAComponentVetoTheChange()
        {
            SdcTestHost host = InitializedHost("basic");
            StepManager steps = host.Steps;

            Assert.Equal(10, steps.CurrentStepId);
            // With mode basic, step 20's XPath is false, so that step is disabled and navigation
            // from 10 goes straight to 30.
            Assert.Equal(new[] { true, false, true }, steps.GetValidStepEnableStatus());
            Assert.False(steps.CanMovePrevious());
            steps.GoToNextStep();
            Assert.Equal(30, steps.CurrentStepId);
            Assert.False(steps.CanMoveNext());
            steps.GoToPreviousStep();
            Assert.Equal(10, steps.CurrentStepId);
            Dictionary<string, object> changed = host.HostEvents.Last(e => e.Key == "StepChanged").Value;
            // Step indexes count disabled steps too: step 30 is at index 2 although only two steps
            // are enabled.
            Assert.Equal(new object[] { 10, 0, 30, 2 }, new[] { changed["NewStepId"], changed["NewStepIndex"], changed["OldStepId"], changed["OldStepIndex"] });

            // Reloading with mode advanced makes step 20's XPath true.
            host.Manager.SetProjectXml(host, Project("advanced"), SetProjectXmlAction.Reload, null);
            Assert.True(steps.GetStep(20).Enabled);
            // Step 10 holds items 1 and 2, neither with a veto. Step 20 holds item 3 with
            // veto='true', so leaving it is refused.
            Assert.True((bool)host.Call("CanChangeStep"));
            steps.GoToNextStep();
            Assert.Equal(20, steps.CurrentStepId);
            Assert.False((bool)host.Call("CanChangeStep"));
        }

        [Fact]
        public void RoutesComponentEventsToSubscribersAndHost()
        {
            SdcTestHost host = InitializedHost("basic");

            // Subscribers 2 and 4 each receive the event. The returned "NodeClicked4" is component
            // 4's ManageEvent answer: the event type followed by its id.
            Assert.Equal("NodeClicked4", host.Component(1).RaiseEvent("NodeClicked", new Dictionary<string, object>()));
            Assert.Contains("NodeClicked", host.Component(2).Received);
            Assert.Contains("NodeClicked", host.Component(4).Received);
            Assert.DoesNotContain("NodeClicked", host.Component(3).Received);

            // Step 30's event line routes RemoveNode from item 2 to item 4, and the publisher then
            // receives AckRemoveNode.
            host.Component(2).RaiseEvent("RemoveNode", new Dictionary<string, object> { { "nodeId", "n1" } });
            Assert.Equal("RemoveNode", host.Component(4).Received.Last());
            Assert.Equal("AckRemoveNode", host.Component(2).Received.Last());

            // The host is expected to receive this event under the same key.
            host.Component(2).RaiseEvent("WriteableParametersRequested", new Dictionary<string, object>());
            Assert.Equal("WriteableParametersRequested", host.HostEvents.Last().Key);

            XmlDocument project = host.Component(2).Project;
            host.Component(2).AddProjectModifiedPath(project, "/project/names/item[1]");
            // The host's ProjectModified parameters carry the paths added for this project and the
            // id of the publishing component.
            host.Component(2).RaiseProjectModifiedEvent(host.Component(2), 2, project);
            Dictionary<string, object> modified = host.HostEvents.Last().Value;
            Assert.Equal("ProjectModified", host.HostEvents.Last().Key);
            Assert.Equal(new List<string> { "/project/names/item[1]" }, modified["modifiedPaths"]);
            Assert.Equal(2, modified["managerId"]);
        }

        [Fact]
        public void CollectsCustomErrorsAndLeafDescriptionsAndHandsOnTheValidation()
        {
            SdcTestHost host = InitializedHost("basic");

            object errors = host.Call("GetCustomErrors");
            // Every item has a leaf, so each component gives one error owned by its own id, in id
            // order.
            Assert.Equal(new[] { 1, 2, 3, 4 }, ((List<ProjectValidity>)errors).Select(v => v.Items.Single().OwnerId));
            object leaves = host.Call("GetLeafDescriptionMapping");
            // Four components with four distinct leaves give four entries, each mapping a leaf to
            // a list of descriptions.
            Assert.Equal(new List<string> { "component 4" }, ((Hashtable)leaves)["/project/outputs"]);
            Assert.Equal(4, ((Hashtable)leaves).Count);
            // Item 1 is linked to item 2, so component 2 is expected to have received component
            // 1's data.
            Assert.Contains("data of 1", host.Component(2).Received);

            host.Call("ProjectValidated", new ProjectValidityGroup());
            // Component 1, on the current step 10, is told to update its graphics; component 4, on
            // step 30, is not.
            Assert.Equal("validated True", host.Component(1).Received.Last());
            Assert.Equal("validated False", host.Component(4).Received.Last());
        }

        [Fact]
        public void ValidityItemDoubleClickShowsTheItemOrSelectsItsStep()
        {
            SdcTestHost host = InitializedHost("basic");

            // The path lies under item 1's leaf, yet the selection is expected on component 2, the
            // one item 1 links to.
            host.Call("ValidityItemDoubleClick", new ValidityItem { AbsolutePath = "/project/zones/zone[1]" });
            Assert.Equal("node /project/zones/zone[1]", host.Component(2).Selected);
            // Item 3 owns /project/extra, but its step 20 is disabled in basic mode.
            Assert.False(host.Manager.IsValidityItemStepEnabled(new ValidityItem { AbsolutePath = "/project/extra/x" }));

            // Item 4 manages /project/outputs and lives on step 30, so the current step moves
            // there before the WPF layout fails and the host absorbs it.
            host.CallUpToLayout("ValidityItemDoubleClick", new ValidityItem { AbsolutePath = "/project/outputs/o[1]" });
            Assert.Equal(30, host.Steps.CurrentStepId);
            Assert.Equal(30, host.HostEvents.Last(e => e.Key == "StepChanged").Value["NewStepId"]);
        }
    }
}
