using System.Collections.Generic;
using CalraVia.GUIMasterComponent;

namespace CalraVia.SpecificBehaviorManager
{
    public enum SpecificCallResult
    {
        NoError = 0,
        MethodOrPrpKeyNotFound,
        ParamKeyNotFound,
        Error,

        // names used by callers
        Success = NoError,
        OK = NoError,
        InputError = ParamKeyNotFound,
        MissingParameter = ParamKeyNotFound,
        Exception = Error
    }
#if false // the same enum as CalraVia.GUIMasterComponent.EventAssignmentStatus, which the build takes
    public enum EventAssignmentStatus
    {
        Assigned = 0,
        NotAssigned
    }
#endif

    public delegate void SpecificBehaviorEventHandler(SpecificBehavior specBehavior, string eventKey, Dictionary<string, object> parameters, out object returnValue);

    /// <summary>
    /// Abstract base class for any specific behavior
    /// </summary>
    public abstract class SpecificBehavior
    {
        public string ConfFileFullPath = null;

        public virtual void Init()
        {
        }

        /// <summary>
        /// Handles an incoming call identified by its method key.
        /// </summary>
        /// <returns>the outcome of the call; the value returned by the call is in returnValue</returns>
        public abstract SpecificCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue);

        /// <summary>
        /// If any, catches the SpecificBehavior's eventhandler event.
        /// </summary>
        public event SpecificBehaviorEventHandler SpecificBehaviorEvent;

        /// <summary>
        /// If any eventhandler is assigned to the SpecificBehaviorEvent, then it is invoked.
        /// In such a case Assigned is returned, and returnValue is the value returned by the callee.
        /// If no eventhandler is assigned to the SpecificBehaviorEvent, then NotAssigned is returned, and returnValue is null.
        /// </summary>
        protected EventAssignmentStatus RaiseSpecificBehaviorEvent(string eventKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            //if there is an eventhandler assigned
            if (SpecificBehaviorEvent != null)
            {
                SpecificBehaviorEvent(this, eventKey, parameters, out returnValue);
                return EventAssignmentStatus.Assigned;
            }
            //no eventhandler assigned
            return EventAssignmentStatus.NotAssigned;
        }
    }
}
