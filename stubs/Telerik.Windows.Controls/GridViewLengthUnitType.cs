// Stand-in for Telerik UI for WPF: how a grid column's width is measured.
namespace Telerik.Windows.Controls
{
    public enum GridViewLengthUnitType
    {
        /// <summary>The grid's default column width.</summary>
        Auto,
        Pixel,
        /// <summary>A share of the room left.</summary>
        Star
    }
}
