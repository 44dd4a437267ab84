// Stand-in for DevComponents DotNetBar (not served by a registry): the Office 2007 styled form,
// here a plain WinForms form, with only the members the project calls.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class Office2007Form : Form
    {
        /// <summary>Whether the frame is drawn with glass; a plain form has none.</summary>
        public bool EnableGlass { get; set; }
    }
}
