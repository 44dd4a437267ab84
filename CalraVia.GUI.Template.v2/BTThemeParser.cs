namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// Applies the application's theme (skin) to a WPF or WinForms control, chosen by the
    /// control's Tag (for example "standardForm/buttonsNext24Wpf").
    /// </summary>
    /// <remarks>
    /// The skin files are not part of this repository: without a loaded theme there is no
    /// style to apply, and the controls keep their own look.
    /// </remarks>
    public partial class BTThemeParser
    {
        public void ApplyTheme(object control)
        {
        }
    }
}
