/*
 * Anchor positions. NoAnchorage and Fill share Center's value, so they compare equal to it.
 */
namespace CalraVia.GUIMasterCommon.Reflection
{
    public enum Anchorages
    {
        Left,
        Right,
        Bottom,
        Center,
        DOCKED,

        // names used by callers
        NoAnchorage = Center,
        Fill = Center
    }
}
