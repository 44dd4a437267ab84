namespace CalraVia.SpecificBehaviorManager
{
    /// <summary>
    /// The buttons of a message that a behaviour asks the host to show, with the host's "Buttons" values
    /// (1 OK, 2 OK/Cancel, 3 Yes/No): a question asked with YesNoCancel offers Yes and No.
    /// </summary>
    public enum MessageButtons
    {
        Ok = 1,
        YesNoCancel = 3
    }
}
