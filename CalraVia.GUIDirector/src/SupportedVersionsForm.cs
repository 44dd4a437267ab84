/*
 * Shows a fixed-size dialog with four label and value pairs in a two-column table and an OK button
 * below them. The constructor sets up the window, and SetCaptions fills the table. SetCaptions
 * clears the table first, so calling it again replaces the rows instead of adding to them.
 */
using System.Windows.Forms;

namespace CalraVia.GUIDirector
{
    /// <summary>The firmware versions of the current device that upload, download and firmware update accept.</summary>
    internal class SupportedVersionsForm : Form
    {
        private readonly TableLayoutPanel _table = new TableLayoutPanel { ColumnCount = 2, Dock = DockStyle.Fill, AutoSize = true };
        private readonly Button _okButton = new Button { DialogResult = DialogResult.OK, Anchor = AnchorStyles.Right };

        internal SupportedVersionsForm()
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = MaximizeBox = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            AcceptButton = _okButton;
            Controls.Add(_table);
        }

        internal void SetCaptions(string title, string okText, string modelLabel, string model, string uploadLabel, string uploadRange,
            string downloadLabel, string downloadRange, string updateLabel, string updateRange)
        {
            Text = title;
            _okButton.Text = okText;
            _table.Controls.Clear();
            AddRow(modelLabel, model);
            AddRow(uploadLabel, uploadRange);
            AddRow(downloadLabel, downloadRange);
            AddRow(updateLabel, updateRange);
            // The OK button goes in the value column of row 4, just under the four pairs in rows 0
            // to 3.
            _table.Controls.Add(_okButton, 1, 4);
        }

        private void AddRow(string label, string value)
        {
            // Each row adds two labels, so half the control count is the next free row. After the
            // model row the table holds 2 controls, so the upload row goes to row 1.
            int row = _table.Controls.Count / 2;
            _table.Controls.Add(new Label { Text = label, AutoSize = true }, 0, row);
            _table.Controls.Add(new Label { Text = value, AutoSize = true }, 1, row);
        }
    }
}
