namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    public enum TransparentBTWindowsButton
    {
        OK,
        Ok = OK,
        OKCancel,
        YesNo,
        YesNoCancel
    }
}
