namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    /// <summary>A pane of the docking control was closed by the user.</summary>
    public delegate void PaneClosedEventHandler(string paneKey);
}
