namespace CalraVia.SpecificBehaviorManager
{
    /// <summary>The buttons of a message that a behaviour asks the host to show (the host's "Buttons" values).</summary>
    public enum MessageButtons
    {
        Ok = 1,
        OKCancel = 2,
        YesNo = 3,
        YesNoCancel = 4
    }
}
