/*
 * Defines the abstract GUIMasterComponent base class, plus the enums and delegates its events use.
 * A component is called inward through IncomingCallHandler with a method key and a parameter
 * dictionary. It speaks outward by raising one of six events whose handlers answer with an
 * EventAssignmentStatus. Each event keeps its handlers in a private delegate field; the protected
 * Raise methods test that field and report NotAssigned when nothing is subscribed. The
 * project-modified helpers build a parameter dictionary and send it through the general GMCEvent
 * under keys from GMCCommonConstants.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Xml;
using CalraVia.Core;

namespace CalraVia.GUIMasterComponent
{
    #region Event assignment enum
    /// <summary>
    /// Has two distinct values, and the other names are aliases of them, so OK, Success and
    /// Assigned compare equal. A switch can label each value only once, and ToString on an aliased
    /// value may return any of its names.
    /// </summary>
    public enum EventAssignmentStatus
    {
        Assigned,
        NotAssigned,

        // names used by callers
        OK = Assigned,
        Success = Assigned,
        NotManaged = NotAssigned,
        EventNotAssignedError = NotAssigned,
        Failure = NotAssigned
    }
    #endregion Event assignment enum

    #region Exceptions
    /// <summary>
    /// Has seven distinct values, and every alias shares one of them. Compare results by value, and
    /// use only one name per value in a switch.
    /// </summary>
    public enum IncomingCallResult
    {
        NoError,                   // no error!
        GmcKeyNotFound,            // error
        MethodOrPrpKeyNotFound,    // error
        ParamKeyNotFound,          // error
        Error,                     // generic error
        ExecutionFailure,          // the call was valid, its execution failed
        Processing,                // the call goes on, its result comes later

        // names used by callers
        OK = NoError,
        Success = NoError,
        ProcessCompletedCorrectly = NoError,
        GMCNotInTheList = GmcKeyNotFound,
        MethodKeyNotFound = MethodOrPrpKeyNotFound,
        NotImplemented = MethodOrPrpKeyNotFound,
        FunctionalityNotSupported = MethodOrPrpKeyNotFound,
        InvalidParameters = ParamKeyNotFound,
        WrongParametersOrUncompleteData = ParamKeyNotFound,
        Failed = ExecutionFailure,
        ProcessCompletedWithError = ExecutionFailure

    }
    #endregion Exceptions

    /// <summary>
    /// Spinning and Indeterminate equal ProgressUnknown, and Bar equals ProgressKnown; the started
    /// event passes this mode together with maxProgressValue.
    /// </summary>
    public enum TimeConsumingTaskMode
    {
        ProgressUnknown,
        ProgressKnown,

        // names used by callers
        Spinning = ProgressUnknown,
        Indeterminate = ProgressUnknown,
        Bar = ProgressKnown
    }

    #region define
    /// <summary>
    /// A handler receives the raising component's key, the event key and a parameter dictionary,
    /// and answers through returnValue. RaiseGMCEvent discards the status the handler returns.
    /// </summary>
    public delegate EventAssignmentStatus GMCEventHandler
        (string gmcKey, string eventKey,
        Dictionary<string, object> parameters,
        out object returnValue);
    public delegate EventAssignmentStatus GMCErrorEventHandler
        (string gmcKey,
        object sender,
        Exception exception);
    public delegate EventAssignmentStatus GMCGotUserActionEventHandler
        (string gmcKey);

    public delegate EventAssignmentStatus GMCTimeConsumingTaskStartedEventHandler
       (string gmcKey,
       string taskId,
       TimeConsumingTaskMode timeConsumingTaskMode,
       int maxProgressValue);
    public delegate EventAssignmentStatus GMCTimeConsumingTaskEndedEventHandler
        (string gmcKey,
        string taskId,
        object returnedObject);
    public delegate EventAssignmentStatus GMCTimeConsumingTaskProgressReportedEventHandler
       (string gmcKey,
       string taskId,
       int progressValue);
    #endregion define

    public abstract class GUIMasterComponent
    {
        #region Props and fields

        /// <summary>
        /// The two project-modified Raise helpers send this property as the source key, while the
        /// other Raise methods take the key as an argument.
        /// </summary>
        public string GMCKey { get; set; }

        public ApplicationContext Context { get; set; }

        #endregion Props and fields

        #region Events

        /// <summary>
        /// The Raise methods test and invoke the private delegate fields; the public event
        /// accessors only add handlers to them and remove handlers from them.
        /// </summary>
        private GMCEventHandler _gmcEvent;
        public event GMCEventHandler GMCEvent
        {
            add { _gmcEvent += value; }
            remove { _gmcEvent -= value; }
        }

        private GMCErrorEventHandler _gmcErrorEvent;
        public event GMCErrorEventHandler GMCErrorEvent
        {
            add { _gmcErrorEvent += value; }
            remove { _gmcErrorEvent -= value; }
        }

        private GMCTimeConsumingTaskStartedEventHandler _gmcTimeConsumingTaskStarted;
        public event GMCTimeConsumingTaskStartedEventHandler GMCTimeConsumingTaskStarted
        {
            add { _gmcTimeConsumingTaskStarted += value; }
            remove { _gmcTimeConsumingTaskStarted -= value; }
        }
        private GMCTimeConsumingTaskEndedEventHandler _gmcTimeConsumingTaskEnded;
        public event GMCTimeConsumingTaskEndedEventHandler GMCTimeConsumingTaskEnded
        {
            add { _gmcTimeConsumingTaskEnded += value; }
            remove { _gmcTimeConsumingTaskEnded -= value; }
        }
        private GMCTimeConsumingTaskProgressReportedEventHandler _gmcTimeConsumingTaskProgressReported;
        public event GMCTimeConsumingTaskProgressReportedEventHandler GMCTimeConsumingTaskProgressReported
        {
            add { _gmcTimeConsumingTaskProgressReported += value; }
            remove { _gmcTimeConsumingTaskProgressReported -= value; }
        }

        private GMCGotUserActionEventHandler _gmcGotUserActionEvent;
        public event GMCGotUserActionEventHandler GMCGotUserActionEvent
        {
            add { _gmcGotUserActionEvent += value; }
            remove { _gmcGotUserActionEvent -= value; }

        }

        /// <summary>
        /// Sets returnValue to null first so it stays null when nothing is subscribed. With several
        /// subscribers the multicast call runs them in order, and returnValue ends up with the last
        /// handler's value. Assigned is reported whenever at least one handler exists, whatever the
        /// handlers return. An exception from a handler propagates, and the remaining handlers are
        /// not run.
        /// </summary>
        protected EventAssignmentStatus RaiseGMCEvent(string gmcKey, string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            if (this._gmcEvent == null)
            {
                return EventAssignmentStatus.NotAssigned;
            }

            this._gmcEvent(gmcKey, eventKey, parameters, out returnValue);
            return EventAssignmentStatus.Assigned;
        }
        /// <summary>
        /// Returns the last subscriber's own status, so the result can be NotAssigned even when a
        /// handler is attached. The other Raise methods below follow the same pattern.
        /// </summary>
        protected EventAssignmentStatus RaiseGMCErrorEvent(string gmcKey, object sender, Exception exception)
        {
            if (this._gmcErrorEvent != null)
            {
                return this._gmcErrorEvent(gmcKey, sender, exception);
            }
            return EventAssignmentStatus.NotAssigned;
        }
        protected EventAssignmentStatus RaiseGMCGotUserActionEvent(string gmcKey)
        {
            if (this._gmcGotUserActionEvent != null)
            {
                return this._gmcGotUserActionEvent(gmcKey);
            }

            return EventAssignmentStatus.NotAssigned;
        }

        /// <summary>
        /// Raises the ProjectModified event (without returned object).
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="projectXml"></param>
        /// <param name="modifiedLeaves">List of modified path of the xml projectXml</param>
        /// <param name="additionalParameters">Dictionary contatining eventual additional parameters.
        /// <p>The dictionary with additional parameters will alwais contains an item related to key "modifiedPaths", unless this dictionary already has an item with this key: in this case, the item with key "modifiedPaths"
        /// will be the one from the dictionary, and NOT the modifedLeaves, that will be dumped in this case.
        /// </param>
        /// <returns></returns>
        protected EventAssignmentStatus RaiseGMCProjectModifiedEvent(object sender, XmlDocument projectXml, List<string> modifiedLeaves, Dictionary<string, object> additionalParameters)
        {

            // A null dictionary is treated as empty so that the copy below has a source.
            if (additionalParameters == null)
            {
                additionalParameters = new Dictionary<string, object>();
            }

            // Copies into a new dictionary so the caller's dictionary is never changed. The copy
            // uses the default string comparer, which is ordinal and case-sensitive, whatever
            // comparer the source used.
            Dictionary<string, object> parameters = new Dictionary<string, object>(additionalParameters);

            // Add throws ArgumentException if additionalParameters already holds sender or
            // projectXml, so callers must not supply those keys; only modifiedPaths is guarded.
            parameters.Add("sender", sender);
            parameters.Add("projectXml", projectXml);

            // Example: with additionalParameters {modifiedPaths: X} and modifiedLeaves Y, the
            // event carries X and Y is dropped. Without that key it carries Y, which may be null.
            if (!parameters.ContainsKey("modifiedPaths"))
            {
                parameters.Add("modifiedPaths", modifiedLeaves);
            }

            object returnValue;
            return RaiseGMCEvent(GMCKey
                 , GMCCommonConstants.ProjectModifiedEvent
                 , parameters
                 , out returnValue);

        }

        /// <summary>
        /// Sends only the sender; returnValue comes from the last handler, or is null when nothing
        /// is subscribed.
        /// </summary>
        protected EventAssignmentStatus RaiseGMCProjectResxModifiedEvent(object sender, out object returnValue)
        {            
            Dictionary<string, object> parameters = new Dictionary<string, object>();         

                parameters.Add("sender", sender);          

            return RaiseGMCEvent(GMCKey
                 , GMCCommonConstants.ProjectResxModifiedEvent
                 , parameters
                 , out returnValue);

        }

        protected EventAssignmentStatus RaiseGMCTimeConsumingTaskStartedEvent(string gmcKey, string taskId, TimeConsumingTaskMode timeConsumingTaskMode, int maxProgressValue)
        {
            if (this._gmcTimeConsumingTaskStarted != null)
            {
                return this._gmcTimeConsumingTaskStarted(gmcKey, taskId, timeConsumingTaskMode, maxProgressValue);
            }
            return EventAssignmentStatus.NotAssigned;
        }
        protected EventAssignmentStatus RaiseGMCTimeConsumingTaskEndedEvent(string gmcKey, string taskId, object returnedObject)
        {
            if (this._gmcTimeConsumingTaskEnded != null)
            {
                return this._gmcTimeConsumingTaskEnded(gmcKey, taskId, returnedObject);
            }
            return EventAssignmentStatus.NotAssigned;
        }
        protected EventAssignmentStatus RaiseGMCTimeConsumingTaskProgressReportedEvent(string gmcKey, string taskId, int progressValue)
        {
            if (this._gmcTimeConsumingTaskProgressReported != null)
            {
                return this._gmcTimeConsumingTaskProgressReported(gmcKey, taskId, progressValue);
            }
            return EventAssignmentStatus.NotAssigned;
        }
        #endregion Events

        #region Methods

        #region Common

        /// <summary>
        /// Each subclass interprets methodKey itself. The result separates lookup failures for the
        /// key or a parameter from ExecutionFailure and from Processing.
        /// </summary>
        public abstract IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue);

        #endregion Common

        #region GUI masters specific

        /// <summary>
        /// Each subclass must supply both a WPF UserControl and an untyped Windows Forms GUI
        /// object.
        /// </summary>
        public abstract UserControl GetWpfControlGUI();

        public abstract object GetWFormsControlGUI();

        /// <summary>
        /// See GMCFactory.InitGUIMasterComponents() for further details
        /// </summary>
        public virtual void Init()
        {
        }

        #endregion GUI masters specific

        #endregion Methods
    }
}
