namespace CalraVia.SDC
{
    /// <summary>
    /// This enum defines the step change mode in the Step Change Method
    /// </summary>
    internal enum ChangeStepMode
    {
        /// <summary>
        /// Move to the previous step
        /// </summary>
        MovePrevious = 0,
        /// <summary>
        /// Move to the next step
        /// </summary>
        MoveNext = 1,
        /// <summary>
        /// Go to the first step
        /// </summary>
        GoToHome = 2,
        /// <summary>
        /// Go to the free Step
        /// </summary>
        Free= 3
    }
}
