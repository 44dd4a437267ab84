// Stand-in for Janus GridEX (not served by a registry): the grid's masked edit box, a plain text box
// that records the Janus style properties.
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
