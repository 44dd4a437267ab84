namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    /// <summary>Where the docking control puts a pane; the names are those of the component XML's anchorages.</summary>
    public enum Anchorages
    {
        Left,
        Right,
        Bottom,
        Center,
        DOCKED
    }
}
