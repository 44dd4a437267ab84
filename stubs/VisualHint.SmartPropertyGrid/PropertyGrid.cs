// Stand-in for VisualHint.SmartPropertyGrid.PropertyGrid (VisualHint Smart PropertyGrid): a control with the grid's
// look settings; what it shows is up to the class that derives from it.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace VisualHint.SmartPropertyGrid
{
    public partial class PropertyGrid : UserControl, ISupportInitialize
    {
        public enum ReadOnlyVisuals
        {
            JustTextGrayed
        }

        public enum ToolTipModes
        {
            Both
        }

        public Color GridBackColor { get; set; }
        public Color GridColor { get; set; }
        public Color HighlightedTextColor { get; set; }
        public double LabelColumnWidthRatio { get; set; }
        public int LeftColumnWidth { get; set; }
        public Color PropertyLabelBackColor { get; set; }
        public Color PropertyValueBackColor { get; set; }
        public int PropertyVerticalMargin { get; set; }
        public ReadOnlyVisuals ReadOnlyVisual { get; set; }
        public Color SelectedBackColor { get; set; }
        public Color SelectedNotFocusedBackColor { get; set; }
        public ToolTipModes ToolTipMode { get; set; }

        public virtual void BeginInit()
        {
        }

        public virtual void EndInit()
        {
        }
    }
}
