// Stand-in for Janus.Windows.EditControls.UIButton (Janus Windows Forms controls): a push button.
using System.Windows.Forms;

namespace Janus.Windows.EditControls
{
    public class UIButton : Button
    {
        public bool ShowFocusRectangle { get; set; }

        public Janus.Windows.UI.Office2007ColorScheme Office2007ColorScheme { get; set; }

        public Janus.Windows.UI.VisualStyle VisualStyle { get; set; }
    }
}
