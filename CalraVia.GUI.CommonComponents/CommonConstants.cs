using System.Drawing;

namespace CalraVia.GUI.CommonComponents
{
    /// <summary>Values that the framework's WinForms components share.</summary>
    public static partial class CommonConstants
    {
        /// <summary>The font of grids, property grids and their comments.</summary>
        public static readonly Font GraphicsComponentsFont = new Font(FontFamily.GenericSansSerif, 8.25f);
    }
}
