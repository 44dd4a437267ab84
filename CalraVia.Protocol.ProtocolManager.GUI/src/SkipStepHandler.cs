namespace CalraVia.Protocol.ProtocolManager.GUI
{
    public enum Direction
    {
        Ahead,
        Back
    }

    /// <summary>A wizard page asks to be passed over, in the given direction.</summary>
    public delegate void SkipStepHandler(Direction dir);
}
