namespace CalraVia.GUIMasterCommon.Reflection
{
    public enum Anchorages
    {
        Left,
        Right,
        Bottom,
        Center
    }
}
