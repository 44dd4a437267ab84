namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// For indication that new step has been loaded in SDC
    /// To update server with screen currently being 
    /// execued
    /// </summary>
    internal delegate void StepChangedEvent(int currentStepIndex,
                                           int currentStepID,
                                           int? previousStepIndex,
                                           int? previousStepId);

}
