namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    public enum TransparentBTWindowsIcon
    {
        None,
        Information,
        Warning,
        Error,
        Question
    }
}
