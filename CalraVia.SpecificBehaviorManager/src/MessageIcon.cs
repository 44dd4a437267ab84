namespace CalraVia.SpecificBehaviorManager
{
    /// <summary>The icon of a message that a behaviour asks the host to show (the host's "Icon" values).</summary>
    public enum MessageIcon
    {
        Error = 1,
        Information = 2,
        Warning = 3,
        Question = 4
    }
}
