/*
 * Checks the base component's event plumbing through a sample subclass that dispatches incoming
 * calls by method key and reports back by raising the base class's events. Each call is made first
 * with no subscribers and then with handlers attached, so the test pins down what each Raise
 * method returns in both states and in what order the events reach a subscriber. The assertions
 * also treat several result names as equal values: OK and Success with NoError, InvalidParameters
 * with ParamKeyNotFound, and MethodKeyNotFound with MethodOrPrpKeyNotFound.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Xml;
using Xunit;

namespace CalraVia.GUIMasterComponent.Tests
{
    /// <summary>A component as the panes implement it: calls come in by key, results go out as events.</summary>
    class SampleGmc : GUIMasterComponent
    {
        public override IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            switch (methodKey)
            {
                case "SetProjectXml":
                    // A missing "projectXml" key returns before any event is raised.
                    if (!parameters.ContainsKey("projectXml"))
                        return IncomingCallResult.InvalidParameters;
                    // The caller receives the event's assignment status: NotAssigned with no
                    // subscriber, Assigned once one is attached. The event parameters carry
                    // sender, projectXml and modifiedPaths.
                    returnValue = RaiseGMCProjectModifiedEvent(this, (XmlDocument)parameters["projectXml"], new List<string> { "/project/name" }, null);
                    return IncomingCallResult.OK;
                case "Export":
                    // Announces a task with a maximum of 2, reports progress 1, then ends it with
                    // "done". The subscriber sees the Bar mode printed as "ProgressKnown".
                    RaiseGMCTimeConsumingTaskStartedEvent(GMCKey, "export", TimeConsumingTaskMode.Bar, 2);
                    RaiseGMCTimeConsumingTaskProgressReportedEvent(GMCKey, "export", 1);
                    RaiseGMCTimeConsumingTaskEndedEvent(GMCKey, "export", "done");
                    return IncomingCallResult.Success;
                case "Fail":
                    // With no subscriber the error event reports Failure, giving ExecutionFailure.
                    // A subscriber that returns OK turns the result into Error.
                    return RaiseGMCErrorEvent(GMCKey, this, new InvalidOperationException()) == EventAssignmentStatus.Failure
                        ? IncomingCallResult.ExecutionFailure : IncomingCallResult.Error;
                default:
                    return IncomingCallResult.MethodKeyNotFound;
            }
        }

        public override UserControl GetWpfControlGUI() { return null; }

        public override object GetWFormsControlGUI() { return null; }
    }

    public class GUIMasterComponentTests
    {
        [Fact]
        public void IncomingCalls_RaiseTheComponentsEventsToTheSubscriber()
        {
            // GMCKey is the key passed with the project-modified and error events, so it shows up
            // as "sample:" in the received list.
            SampleGmc gmc = new SampleGmc { GMCKey = "sample" };
            XmlDocument project = new XmlDocument();
            object returned;
            Assert.Equal(IncomingCallResult.OK, gmc.IncomingCallHandler("SetProjectXml", new Dictionary<string, object> { { "projectXml", project } }, out returned));
            Assert.Equal(EventAssignmentStatus.NotAssigned, returned);
            // Null parameters are fine here because the Fail branch never reads them.
            Assert.Equal(IncomingCallResult.ExecutionFailure, gmc.IncomingCallHandler("Fail", null, out returned));

            var received = new List<string>();
            Dictionary<string, object> eventParameters = null;
            // Any lambda with an out parameter must spell out every parameter type, so this
            // handler cannot use implicit types like the others.
            gmc.GMCEvent += (string key, string eventKey, Dictionary<string, object> parameters, out object value) =>
            {
                received.Add(key + ":" + eventKey);
                eventParameters = parameters;
                value = null;
                return EventAssignmentStatus.Assigned;
            };
            gmc.GMCErrorEvent += (key, sender, exception) => { received.Add(key + ":error:" + exception.GetType().Name); return EventAssignmentStatus.OK; };
            gmc.GMCTimeConsumingTaskStarted += (key, task, mode, max) => { received.Add(task + ":start:" + mode + ":" + max); return EventAssignmentStatus.Assigned; };
            gmc.GMCTimeConsumingTaskProgressReported += (key, task, progress) => { received.Add(task + ":progress:" + progress); return EventAssignmentStatus.Assigned; };
            gmc.GMCTimeConsumingTaskEnded += (key, task, result) => { received.Add(task + ":end:" + result); return EventAssignmentStatus.Assigned; };

            Assert.Equal(IncomingCallResult.NoError, gmc.IncomingCallHandler("SetProjectXml", new Dictionary<string, object> { { "projectXml", project } }, out returned));
            Assert.Equal(EventAssignmentStatus.Assigned, returned);
            Assert.Same(gmc, eventParameters["sender"]);
            Assert.Same(project, eventParameters["projectXml"]);
            Assert.Equal(new List<string> { "/project/name" }, eventParameters["modifiedPaths"]);
            Assert.Equal(IncomingCallResult.NoError, gmc.IncomingCallHandler("Export", null, out returned));
            Assert.Equal(IncomingCallResult.Error, gmc.IncomingCallHandler("Fail", null, out returned));
            // An empty dictionary takes the missing-key branch.
            Assert.Equal(IncomingCallResult.ParamKeyNotFound, gmc.IncomingCallHandler("SetProjectXml", new Dictionary<string, object>(), out returned));
            Assert.Equal(IncomingCallResult.MethodOrPrpKeyNotFound, gmc.IncomingCallHandler("Other", null, out returned));
            // The order of entries is the order the handler raised the events: project change,
            // then the export task's start, progress and end, and last the error.
            Assert.Equal(new[] { "sample:" + GMCCommonConstants.ProjectModifiedEvent, "export:start:ProgressKnown:2", "export:progress:1", "export:end:done", "sample:error:InvalidOperationException" }, received);
        }
    }
}
