// Stand-in for Janus GridEX and UI (not served by a registry): the edit controls, plain WinForms
// controls with the Janus style properties, which only record the style.
using System.Windows.Forms;

namespace Janus.Windows.GridEX.EditControls
{
    public class MaskedEditBox : TextBox
    {
        public bool IncludeLiterals { get; set; }

        public Janus.Windows.GridEX.Office2007ColorScheme Office2007ColorScheme { get; set; }

        public Janus.Windows.GridEX.VisualStyle VisualStyle { get; set; }
    }
}

namespace Janus.Windows.EditControls
{
    public class UIButton : Button
    {
        public bool ShowFocusRectangle { get; set; }

        public Janus.Windows.UI.Office2007ColorScheme Office2007ColorScheme { get; set; }

        public Janus.Windows.UI.VisualStyle VisualStyle { get; set; }
    }

    public class UIGroupBox : GroupBox, System.ComponentModel.ISupportInitialize
    {
        public Janus.Windows.UI.Office2007ColorScheme Office2007ColorScheme { get; set; }

        public Janus.Windows.UI.Dock.PanelVisualStyle VisualStyle { get; set; }

        public void BeginInit() { }

        public void EndInit() { }
    }
}

namespace Janus.Windows.UI
{
    public enum VisualStyle { Standard, Office2003, Office2007, Office2010, VS2005 }

    public enum Office2007ColorScheme { Default, Black, Blue, Silver, Custom }
}

namespace Janus.Windows.UI.Dock
{
    public enum PanelVisualStyle { Standard, Office2003, Office2007, Office2010, VS2005 }
}
