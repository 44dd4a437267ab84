namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>An update of a WinForms control to the given mode.</summary>
    public delegate void SafeUpdateUICaller(UIMode uiMode);
}
