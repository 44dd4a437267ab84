/*
 * Draws a border of configurable colour and thickness around a WinForms panel; changing either
 * property repaints it.
 */
using System.Drawing;
using System.Windows.Forms;

namespace CalraVia.GUI.Core.Panels
{
    /// <summary>A panel with a border of a chosen colour and width.</summary>
    public class PanelEx : Panel
    {
        private Color _borderColor = SystemColors.ControlDark;
        private int _borderWidth = 1;

        public Color BorderColor
        {
            get { return _borderColor; }
            set { _borderColor = value; Invalidate(); }
        }

        public int BorderWidth
        {
            get { return _borderWidth; }
            set { _borderWidth = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // A zero or negative width draws no border.
            if (_borderWidth <= 0)
                return;
            // The pen is centred on the rectangle's edge, so offsetting by half the width keeps
            // the whole stroke inside. With width 4, the rectangle starts at 2,2 and measures
            // Width-4 by Height-4.
            using (var pen = new Pen(_borderColor, _borderWidth))
                e.Graphics.DrawRectangle(pen, _borderWidth / 2f, _borderWidth / 2f, Width - _borderWidth, Height - _borderWidth);
        }
    }
}
