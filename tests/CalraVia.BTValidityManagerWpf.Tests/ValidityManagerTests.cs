/*
 * Tests the validity pane ValidityManager with a PrjValidityManager joined to it by reflection,
 * without running the pane's constructor. Setup loads English texts into the pane, stores the
 * manager in the pane's private mgr field, and subscribes the pane's step-enabled handler to the
 * manager's private event. As a result, each row the manager builds is queried through the pane
 * and forwarded to the host via GMCEvent. Tests feed validity groups through Update and method
 * calls through IncomingCallHandler. They read the resulting rows from the manager's private
 * _msgList.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterComponent;
using Xunit;

namespace CalraVia.BTValidityManagerWpf.Tests
{
    public class ValidityManagerTests
    {
        /// <summary>
        /// Private instance members, reached by reflection, on both the pane and the manager.
        /// </summary>
        const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;
        /// <summary>
        /// Static, so Group and the tests share the same two project guids within a run.
        /// </summary>
        static readonly Guid ProjectA = Guid.NewGuid(), ProjectB = Guid.NewGuid();

        readonly ValidityManager _pane;
        readonly PrjValidityManager _mgr;
        readonly List<string> _events = new List<string>();
        readonly List<ValidityItem> _disabledSteps = new List<ValidityItem>();

        /// <summary>
        /// The pane as its constructor joins it, less its WPF control (BTValidity), which does not run under Mono;
        /// the host answers the step-enabled query and records the events.
        /// </summary>
        public ValidityManagerTests()
        {
            // GetUninitializedObject runs neither the constructor nor any field initializer, so
            // every field the tests use must be set here by hand.
            _pane = (ValidityManager)FormatterServices.GetUninitializedObject(typeof(ValidityManager));
            _pane.GMCKey = "validityManager";
            // Loads the English texts the pane's messages use, such as "Project P1 is not valid".
            typeof(ValidityManager).GetMethod("InitLanguageManager", Private).Invoke(_pane, new object[] { "en" });
            _mgr = new PrjValidityManager(null);
            typeof(ValidityManager).GetField("mgr", Private).SetValue(_pane, _mgr);
            // Bound to _pane, so the private handler runs on this instance.
            Delegate stepEnabled = Delegate.CreateDelegate(typeof(ValidityItemStepEnabledHandler), _pane,
                typeof(ValidityManager).GetMethod("PrjValidityManager_validityItemStepEnabled", Private));
            // The event is private, so its add accessor is fetched with nonPublic true and invoked
            // directly.
            typeof(PrjValidityManager).GetEvent("validityItemStepEnabled", Private).GetAddMethod(true).Invoke(_mgr, new object[] { stepEnabled });
            _pane.GMCEvent += (string key, string eventKey, Dictionary<string, object> parameters, out object value) =>
            {
                var item = (ValidityItem)parameters["item"];
                _events.Add(key + ":" + eventKey + ":" + item.ItemValidityDescription);
                // The answer is the step-enabled flag; it is false only for items listed in
                // _disabledSteps.
                value = !_disabledSteps.Contains(item);
                return EventAssignmentStatus.Assigned;
            };
        }

        List<GridMessage> Shown()
        {
            // Reads the rows the manager holds at that moment; tests call it again after each
            // step.
            return (List<GridMessage>)typeof(PrjValidityManager).GetField("_msgList", Private).GetValue(_mgr);
        }

        static ProjectValidity Validity(int ownerId, Guid guid, params ValidityItem[] items)
        {
            var validity = new ProjectValidity(ownerId, guid);
            items.ToList().ForEach(validity.Add);
            return validity;
        }

        static ValidityItem Item(Severity severity, string text)
        {
            return new ValidityItem { Severity = severity, ItemValidityDescription = text };
        }

        IncomingCallResult Call(string methodKey, Dictionary<string, object> parameters)
        {
            object returned;
            return _pane.IncomingCallHandler(methodKey, parameters, out returned);
        }

        ProjectValidityGroup Group()
        {
            var group = new ProjectValidityGroup();
            // Owner -100 in project A has an Error, a Warning and a Fatal item; in project B it
            // has one Error. Owner -101 in project A has an item of Severity.WARNING, a separate
            // member from Warning.
            group.SetProjectValidity(Validity(-100, ProjectA, Item(Severity.Error, "a error"), Item(Severity.Warning, "a warning"), Item(Severity.Fatal, "a fatal")));
            group.SetProjectValidity(Validity(-100, ProjectB, Item(Severity.Error, "b error")));
            group.SetProjectValidity(Validity(-101, ProjectA, Item(Severity.WARNING, "plant warning")));
            return group;
        }

        [Fact]
        public void ProjectValidated_ListsTheErrorsAndWarningsOfTheActiveOwnersAndProject()
        {
            // Owner -100 with project A lists only "a error" and "a warning": the Fatal item,
            // project B and owner -101 are all left out.
            Assert.Equal(IncomingCallResult.ProcessCompletedCorrectly, Call("SetActiveConfiguration",
                new Dictionary<string, object> { { "ownerIds", new List<int> { -100 } }, { "guid", ProjectA } }));
            _mgr.Update(Group());
            Assert.Equal(new[] { "a error", "a warning" }, Shown().Select(m => m.Desc));
            Assert.Equal(new[] { Severity.Error, Severity.Warning }, Shown().Select(m => m.MsgType).ToArray());
        }

        [Fact]
        public void SetActiveConfigurationAndProjectNamesWithErrors_AddAnErrorPerInvalidProjectWhenThePlantIsShown()
        {
            _mgr.Update(Group());
            // Guid.Empty lists the items of every project for the given owners, in group order,
            // followed by one error row per project name with errors. The Fatal item is still left
            // out.
            Assert.Equal(IncomingCallResult.ProcessCompletedCorrectly, Call("SetActiveConfiguration", new Dictionary<string, object>
                { { "ownerIds", new List<int> { -100, -101 } }, { "guid", Guid.Empty }, { "projectNameWithErrors", new List<string> { "P1" } } }));
            Assert.Equal(new[] { "a error", "a warning", "b error", "plant warning", "Project P1 is not valid" }, Shown().Select(m => m.Desc));

            // Replaces the project rows: after the four item rows come P2 and P3, and P1 is gone.
            Assert.Equal(IncomingCallResult.ProcessCompletedCorrectly, Call("SetProjectNameWithErrors",
                new Dictionary<string, object> { { "prjNameWithErrors", new List<string> { "P2", "P3" } } }));
            Assert.Equal(new[] { "Project P2 is not valid", "Project P3 is not valid" }, Shown().Skip(4).Select(m => m.Desc));

            // With neither guid nor names, only owner -100's items across all projects remain,
            // with no project rows.
            Assert.Equal(IncomingCallResult.ProcessCompletedCorrectly, Call("SetActiveConfiguration",
                new Dictionary<string, object> { { "ownerIds", new List<int> { -100 } } }));
            Assert.Equal(new[] { "a error", "a warning", "b error" }, Shown().Select(m => m.Desc));

            // A null ownerIds is rejected, and a method key the pane does not handle is reported
            // as unsupported.
            Assert.Equal(IncomingCallResult.WrongParametersOrUncompleteData, Call("SetActiveConfiguration",
                new Dictionary<string, object> { { "ownerIds", null }, { "guid", ProjectA } }));
            Assert.Equal(IncomingCallResult.FunctionalityNotSupported, Call("UpdateForLogging", new Dictionary<string, object>()));
        }

        [Fact]
        public void RowsOfDisabledStepsAreGreyed_DoubleClickRaisesTheItemToTheHost()
        {
            ProjectValidityGroup group = Group();
            // Marks owner -100's first item in project B, the "b error" item, as disabled.
            _disabledSteps.Add(group.GetValidityItemsByOwnerIdsAndGuid(new List<int> { -100 }, ProjectB)[0]);
            Call("SetActiveConfiguration", new Dictionary<string, object> { { "ownerIds", new List<int> { -100 } } });
            // Empties the list so that its indexes count only the queries made by the Update
            // below; the third query is for "b error".
            _events.Clear();
            _mgr.Update(group);
            Assert.Equal(new[] { true, true, false }, Shown().Select(m => m.Enabled));
            Assert.Equal("validityManager:VMValidityItemStepEnabled:b error", _events[2]);

            // Invokes the double-click handler with the first row's EntytyRef; the pane raises
            // VMValidityItemDoubleClick to the host with that item.
            typeof(ValidityManager).GetMethod("BTValidityGUI_validityItemDoubleClick", Private).Invoke(_pane, new[] { Shown()[0].EntytyRef });
            Assert.Equal("validityManager:VMValidityItemDoubleClick:a error", _events.Last());
        }
    }
}
