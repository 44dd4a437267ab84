namespace calravia.GUIMaster
{
    /// <summary>Tells which component the main window is starting (its localised text).</summary>
    public delegate void CmpStatusChangedHandler(string componentInfo);
}
