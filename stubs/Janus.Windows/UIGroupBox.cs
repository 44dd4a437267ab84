// Stand-in for Janus.Windows.EditControls.UIGroupBox (Janus Windows Forms controls): a group box with a visual style.
using System.ComponentModel;
using System.Windows.Forms;
using Janus.Windows.UI.Dock;

namespace Janus.Windows.EditControls
{
    public class UIGroupBox : GroupBox, ISupportInitialize
    {
        public PanelVisualStyle VisualStyle { get; set; }

        public Janus.Windows.UI.Office2007ColorScheme Office2007ColorScheme { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }
}
