using System;
using System.Collections.Generic;

using CalraVia.SDC.Model;
using CalraVia.SDC.Parser;
using CalraVia.SDC.Utility;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.GUIMasterCommon;
using System.Linq;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Step Manager class to 
    /// 1. Parse and load the xml documents
    /// 2. Validate steps
    /// 3. Manage engine properties
    /// </summary>
    internal class StepManager
    {
        #region Delegates & events
        internal event ErrorCollectedEventHandler ErrorCollected;
        internal event StepChangedEvent StepChanged;
        #endregion

        #region Instance Variables
        int _currentStepIndex;
        List<Step> _stepList;
        internal SDCMode SdcMode;
        #endregion
        #region Properties

        internal SDCStyle Style { get; private set; }
        internal Step CurrentStep { get; private set; }
        internal int CurrentStepId
        {
            get
            {
                return (CurrentStep != null) ? CurrentStep.Id : -1;
            }
        }
        #endregion

        #region Constructor
        internal StepManager(XmlDocument xDoc)
        {
            try
            {
                StepParser.ParseSteps(xDoc, out SdcMode, out SDCStyle style, out
                                      List<Step> steps);

                this.Style = style;
                _stepList = steps;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                {
                    throw ex;
                }
                else
                {
                    throw new BTException(Localization.Localize.GetString("err.internalError"));
                }

            }
        }
        #endregion

        #region Methods

        #region Chadding Events

        /// <summary>
        /// Gets the subscribers for a passed publisher id and event combination
        /// in CurrentStep
        /// </summary>
        /// <param name="publisherId">Publisher id (Control)</param>
        /// <param name="eventType">Event Type</param>
        /// <returns>  </returns>
        internal List<int> GetSubscribers(int publisherId, string eventType)
        {
            return CurrentStep.GetSubscribers(publisherId, eventType);
        }

        /// <summary>
        /// Gets the list of events the control (publisherid) is subscribed to
        /// in other steps
        /// </summary>
        /// <param name="subscriberId">Subscriber id (Control)</param>
        /// <param name="eventType">Event Type</param>
        /// <returns>List of either subscriber - event combination</returns>
        internal List<int> GetSubscribersOtherSteps(int publisherId, string eventType)
        {
            List<int> ret = new List<int>();
            foreach (Step step in _stepList)
            {
                if (step != CurrentStep)
                {
                    List<int> subs = step.GetSubscribers(publisherId, eventType);
                    if (subs != null)
                    {
                        ret.AddRange(subs);
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Gets the event for the combination of publisher id and eventtype
        /// combination (in currentstep)
        /// </summary>
        /// <param name="publisherId">Publisher id (Control)</param>
        /// <param name="eventType">Event Type</param>
        /// <returns></returns>
        internal Event GetEvent(int publisherId, string eventType)
        {
            return CurrentStep.GetEvent(publisherId, eventType);
        }

        /// <summary>
        /// Gets the list of events the control (subscriber id) is subscribed to
        /// for the subscriber - event combination
        /// </summary>
        /// <param name="publisherId">Publisher id (Control)</param>
        /// <param name="eventType">Event Type</param>
        /// <returns>List of either subscriber - event combination</returns>
        internal List<Event> GetEventsOtherSteps(int publisherId, string eventType)
        {
            List<Event> ret = new List<Event>();
            foreach (Step step in _stepList)
            {
                if (step != CurrentStep)
                {
                    Event evt = step.GetEvent(publisherId, eventType);
                    if (evt != null)
                    {
                        ret.Add(evt);
                    }
                }
            }
            return ret;
        }
        #endregion

        #region Step Lists - Available & Valid

        internal List<Step> GetValidSteps()
        {
            return _stepList.FindAll(delegate(Step step)
            {
                return step.Valid;
            }
           );
        }

        internal List<Step> GetAvailableSteps()
        {
            return _stepList.FindAll(delegate(Step step)
            {
                return step.IsAvailable;
            }
           );
        }

        internal int GetNumberOfAvailableSteps()
        {
            return GetAvailableSteps().Count;
        }

        internal int GetNumberOfValidSteps()
        {
            return GetValidSteps().Count;
        }
        #endregion

        #region Step lists - Enabled
        internal List<Step> GetEnabledSteps()
        {
            return _stepList.FindAll(delegate(Step step)
            {
                return step.IsAvailable && step.Enabled;
            }
           );
        }

        internal int GetNumberOfEnabledSteps()
        {
            return GetEnabledSteps().Count;
        }

        #endregion

        #region Get Step by various info
        internal Step GetStepFromIndex(int index)
        {
            return _stepList.Find(delegate(Step step)
                                 {
                                     return step.Index == index;
                                 }
                                 );
        }

        internal Step GetStepByPosition(int position)
        {
            return _stepList.Find(delegate(Step step)
                                 {
                                     return step.Position == position;
                                 }
                                 );
        }
        #endregion

        #region Navigation - Predicates
        internal bool CanMoveNext()
        {
            List<Step> next = GetNextSteps(true);
            return (next != null && next.Count >= 1);
        }

        internal bool CanMovePrevious()
        {
            List<Step> next = GetPreviousSteps(true);
            return (next != null && next.Count >= 1);
        }
        #endregion

        #region  navigation properties
        internal bool[] GetValidStepEnableStatus()
        {
            List<Step> availableSteps = GetAvailableSteps();
            availableSteps.Sort(Step.CompareStepsByIndex);

            bool[] ret = new bool[availableSteps.Count];
            for (int i = 0; i < availableSteps.Count; i++)
            {
                ret[i] = availableSteps[i].Enabled;
            }
            return ret;
        }
        #endregion

        #region Navigation - Go To
        internal Step GetStep(int id)
        {
            return _stepList.Find(delegate(Step step)
                                 {
                                     return (step.Id == id);
                                 }
                                 );
        }

        internal void GoToStep(int index)
        {
            SetCurrentStep(index);
        }

        internal void GoToPreviousStep()
        {
            Step step = GetPreviousStep(true); // previous ideally available AND enabled step
            if (step != null)
            {
                SetCurrentStep(step.Index);
            }
        }

        internal void GoToHome()
        {
            Step step = GetHomeStep(true); // First enabled and available step
            if (step != null)
            {
                SetCurrentStep(step.Index);
            }
        }

        internal void GoToNextStep()
        {
            Step step = GetNextStep(true); // Next available and enabled step
            if (step != null)
            {
                SetCurrentStep(step.Index);
            }
        }
        #endregion

        #endregion

        #region Internal Methods

        /// <summary>
        /// Gets all the user controls created on all the steps
        /// to be used to process the winnipeg event communication
        /// on the controls
        /// </summary>
        /// <returns>List of all the user controls</returns>
        internal List<CalraVia.SDC.Model.SDCComponentModel> GetAllControls()
        {
            List<CalraVia.SDC.Model.SDCComponentModel> retList = new List<CalraVia.SDC.Model.SDCComponentModel>();
            _stepList.ForEach(delegate(Step step)
            {
                retList.AddRange(step.GetAllSDCComponentModels());
            }
                        );
            return retList;
        }

        /// <summary>
        /// Called while closing SDC
        /// To dispose off all control references and 
        /// event handlers
        /// </summary>
        internal void Dispose()
        {
            #region Dispose of step collection - and their dispose methods, respectively
            if (_stepList != null)
            {
                _stepList.Clear();
                _stepList = null;
            }
            #endregion

            /// GC Collect is a performance expense
            /// but it is required to clean up the references 
            /// Step class uses winnipeg event assignment which assigns
            /// to Static Winnipeg class hence there can be a lot of
            /// dangling references in the memory as object of each step class
            /// is held by the static references in winnipeg class.
            GC.Collect();
        }

        internal int GetStepIndexFromStepId(int stepId)
        {
            Step step = GetStep(stepId);
            if (step != null)
            {
                return step.Index;
            }
            return -1; // step not available
        }

        internal void SetStepNotValid(int stepId)
        {
            Step step = GetStep(stepId);
            if (step == null)
            {
                return;
            }

            step.Valid = false;

            if (GetAvailableSteps().Count < 2)
            {
                this.Style = SDCStyle.SingleStep;
            }
        }
        #endregion

        #region Internal methods for manipulating steps
        internal void UpdateEnableStatusOfSteps(XmlDocument projectXml)
        {
            foreach (Step step in _stepList)
            {
                step.UpdateEnable(projectXml);
            }
        }

        internal void UpdateStepsIndex()
        {
            int indexCounter = 0;
            _stepList.Sort(CalraVia.SDC.Model.Step.CompareStepsByIndex);

            foreach (Step s in _stepList)
            {
                s.Index = s.IsAvailable ? indexCounter++ : -1;
            }
        }

        internal void UpdateStepsPosition()
        {
            int posCounter = 1; // start with one.
            _stepList.Sort(CalraVia.SDC.Model.Step.CompareStepsByIndex);

            foreach (Step step in _stepList)
            {
                step.Position = (step.Enabled && step.IsAvailable) ? posCounter++ : -1;
            }
        }
        #endregion

        #region Internal helper methods

        /// <summary>
        /// Sets the current step being executed by the sdc
        /// Fires the step changed event to update the step manager 
        /// </summary>
        /// <param name="index">Step index to be executed</param>
        private void SetCurrentStep(int index)
        {
            int? prevStepId = null;
            int? prevStepIndex = null;

            if (CurrentStep != null)
            {
                prevStepId = CurrentStep.Id;
                prevStepIndex = CurrentStep.Index;
            }
            _currentStepIndex = index;
            CurrentStep = this.GetStepFromIndex(index);
            if (StepChanged != null)
            {
                if (CurrentStep != null)
                {
                    StepChanged(CurrentStep.Index, CurrentStep.Id, prevStepIndex, prevStepId);
                }
            }
        }

        /// <summary>
        /// Gets the enabled and available next step
        /// </summary>
        /// <param name="onlyEnabledSteps">Just get enabled steps if the
        /// parameter is true </param>
        private Step GetNextStep(bool onlyEnabledSteps)
        {
            //Get next steps - whether they should also be in the enabled list.
            List<Step> steps = GetNextSteps(onlyEnabledSteps);
            if (steps == null || steps.Count == 0)
            {
                return null;
            }

            return GetStepFromIndex(steps.Min(step => step.Index));
        }

        /// <summary>
        /// Gets the previous enabled and available step
        /// </summary>
        /// <param name="onlyEnabledSteps">Just get enabled steps if the
        /// parameter is true</param>
        private Step GetPreviousStep(bool onlyEnabledSteps)
        {
            //Get previous steps - whether they should also be in the enabled list.
            List<Step> steps = GetPreviousSteps(onlyEnabledSteps);
            if (steps == null || steps.Count == 0)
            {
                return null;
            }

            return GetStepFromIndex(steps.Max(step => step.Index));
        }

        /// <summary>
        /// Gets the first enabled and available step
        /// </summary>
        /// <param name="onlyEnabledSteps">Just get enabled steps if the
        /// parameter is true</param>
        private Step GetHomeStep(bool onlyEnabledSteps)
        {
            List<Step> availableSteps = onlyEnabledSteps ? GetEnabledSteps() : GetAvailableSteps();

            if (availableSteps == null || availableSteps.Count == 0)
            {
                return null;
            }

            return GetStepFromIndex(availableSteps.Min(step => step.Index));
        }

        /// <summary>
        /// Gets the list of all next steps from currentstep
        /// </summary>
        /// <param name="onlyEnabledSteps">Whether to get only enabled and valid steps
        /// or all the next steps irrespective of the steps being enabled</param>
        /// <returns></returns>
        private List<Step> GetNextSteps(bool onlyEnabledSteps)
        {
            return _stepList.FindAll(delegate(Step s)
            {
                return (((onlyEnabledSteps && s.Enabled) || !onlyEnabledSteps)
                        && s.Index > _currentStepIndex
                        && s.Valid); // whether to get only enabled steps or all the next steps
                                                // irrespective of enabled state.
            }
           );
        }

        private List<Step> GetPreviousSteps(bool onlyEnabledSteps)
        {
            return _stepList.FindAll(delegate(Step s)
            {
                return (((onlyEnabledSteps && s.Enabled) || !onlyEnabledSteps)
                       && s.Index < _currentStepIndex
                       && s.Valid); // whether to get only enabled steps or all the next steps
                                              // irrespective of enabled state.
            }
           );
        }
        #endregion
    }
}
