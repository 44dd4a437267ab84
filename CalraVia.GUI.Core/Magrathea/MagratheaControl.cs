using System.Windows.Forms;

namespace CalraVia.GUI.Core.Magrathea
{
    /// <summary>Base of the framework's WinForms user controls: Format gives them the common layout.</summary>
    public class MagratheaControl : UserControl
    {
        /// <summary>Fills the parent and scales by font, as every framework control does.</summary>
        protected void Format()
        {
            Dock = DockStyle.Fill;
            AutoScaleMode = AutoScaleMode.Font;
        }
    }
}
