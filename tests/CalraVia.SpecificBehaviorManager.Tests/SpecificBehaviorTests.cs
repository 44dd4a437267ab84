/*
 * A sample plug-in derived from SpecificBehavior accepts only the set-login-parameters call and
 * hands the login value to the program by raising a "ShowMessage" event. The test checks that the
 * result of the call depends on whether the program has attached a handler, and that the handler's
 * out value comes back as the call's return value.
 */
using System.Collections.Generic;
using CalraVia.GUIMasterComponent;
using Xunit;

namespace CalraVia.SpecificBehaviorManager.Tests
{
    /// <summary>A plug-in as the program drives it: it gets the login parameters and asks the program to act.</summary>
    class SampleBehavior : SpecificBehavior
    {
        public override SpecificCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            // Any other method key is refused before the parameters are looked at.
            if (methodKey != SpecificBehaviorConstants.SetLoginParametersMethod)
                return SpecificCallResult.InputError;
            if (!parameters.ContainsKey(SpecificBehaviorConstants.SetLoginParametersParLogin))
                return SpecificCallResult.MissingParameter;
            // The program's handler receives this plug-in, the event key and a new dictionary
            // holding only the login, and its out value becomes returnValue.
            EventAssignmentStatus status = RaiseSpecificBehaviorEvent("ShowMessage",
                new Dictionary<string, object> { { "login", parameters[SpecificBehaviorConstants.SetLoginParametersParLogin] } }, out returnValue);
            // The outcome depends only on whether a handler was attached, not on what the handler
            // returned.
            return status == EventAssignmentStatus.Assigned ? SpecificCallResult.Success : SpecificCallResult.Error;
        }
    }

    public class SpecificBehaviorTests
    {
        [Fact]
        public void IncomingCall_RaisesThePluginEventToTheProgram_AndReportsItsOutcome()
        {
            SampleBehavior behavior = new SampleBehavior();
            var login = new Dictionary<string, object> { { SpecificBehaviorConstants.SetLoginParametersParLogin, 2 } };
            object returned;
            // Nothing is attached yet, so the raise is not assigned and the call reports Error.
            Assert.Equal(SpecificCallResult.Error, behavior.IncomingCallHandler(SpecificBehaviorConstants.SetLoginParametersMethod, login, out returned));

            SpecificBehavior sender = null;
            string key = null;
            behavior.SpecificBehaviorEvent += (SpecificBehavior sb, string eventKey, Dictionary<string, object> parameters, out object value) =>
            {
                sender = sb;
                key = eventKey + ":" + parameters["login"];
                value = "shown";
            };
            Assert.Equal(SpecificCallResult.NoError, behavior.IncomingCallHandler(SpecificBehaviorConstants.SetLoginParametersMethod, login, out returned));
            Assert.Same(behavior, sender);
            Assert.Equal("ShowMessage:2", key);
            Assert.Equal("shown", returned);
            // An empty dictionary takes the branch for a missing login.
            Assert.Equal(SpecificCallResult.ParamKeyNotFound, behavior.IncomingCallHandler(SpecificBehaviorConstants.SetLoginParametersMethod, new Dictionary<string, object>(), out returned));
        }
    }
}
