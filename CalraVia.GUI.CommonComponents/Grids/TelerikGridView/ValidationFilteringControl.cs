using Telerik.Windows.Controls.GridView;

namespace CalraVia.GUI.CommonComponents.Grids.TelerikGridView
{
    /// <summary>The filtering control of the severity column of the validity grids.</summary>
    public class ValidationFilteringControl : FilteringControl
    {
    }
}
