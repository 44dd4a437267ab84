using Telerik.Windows.Controls;

namespace CalraVia.GUI.CommonComponents.Grids.TelerikGridView
{
    /// <summary>
    /// An image column of a Telerik grid whose cells show the image that the bound value names
    /// (for example a message's severity icon), and that can be filtered on that value.
    /// </summary>
    public class FilterableImageColumn : GridViewImageColumn
    {
    }
}
