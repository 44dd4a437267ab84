namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// The delegate for the Step Changed event.
    /// </summary>
    /// <remarks>
    /// It notify the current active step index.
    /// </remarks>
    /// <param name="newStepIndex">The current active step index</param>
    /// <param name="newStepId">The new step id</param>
    /// <param name="oldStepIndex">The previous step index</param>
    /// <param name="oldStepId">The old step id</param>
    internal delegate void StepChangedEvent(int newStepIndex, int newStepId, int? oldStepIndex, int? oldStepId);
}
