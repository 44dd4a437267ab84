namespace calravia.GUIMaster
{
    /// <summary>Delegate of the obsolete ModBasNodesVisibilityChanged event, which nothing raises.</summary>
    public delegate void GUIModBasNodesVisibilityEventHandler(object sender, object param);
}
