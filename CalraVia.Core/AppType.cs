namespace CalraVia.Core
{
    /// <summary>
    /// Kind of application the GUIDirector runs; the main window loads the panes that each kind needs.
    /// </summary>
    public enum AppType
    {
        DeviceConfiguration,
        ProjectConfiguration,
        VC3Core
    }
}
