/*
 * Draws a picture centred in a panel filling the control, loaded from a path given after
 * construction.
 */
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace calravia.GUIMaster.Views
{
    /// <summary>The panel shown when no pane is: the application's picture (appParams "nothingImagePath"), centred.</summary>
    internal class NothingPanel : UserControl
    {
        private readonly PictureBox _picture = new PictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.CenterImage };

        internal NothingPanel()
        {
            Tag = "standardForm/nothingPanel";
            Controls.Add(_picture);
        }

        internal void SetImage(string imagePath)
        {
            // A path that does not exist leaves the picture as it was, empty on a new panel.
            if (File.Exists(imagePath))
                _picture.Image = Image.FromFile(imagePath);
        }
    }
}
