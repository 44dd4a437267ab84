namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>How a docked pane blinks to draw the eye: for errors, for warnings, or not at all.</summary>
    public enum BlinkType
    {
        None,
        Errors,
        Warnings
    }
}
