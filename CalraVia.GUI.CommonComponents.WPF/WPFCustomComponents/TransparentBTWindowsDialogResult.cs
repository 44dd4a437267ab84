namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    public enum TransparentBTWindowsDialogResult
    {
        None,
        OK,
        Cancel,
        Yes,
        No
    }
}
