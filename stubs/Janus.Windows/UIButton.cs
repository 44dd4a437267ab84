// Stand-in for Janus.Windows.EditControls.UIButton (Janus Windows Forms controls): a push button.
using System.Windows.Forms;

namespace Janus.Windows.EditControls
{
    public class UIButton : Button
    {
    }
}
